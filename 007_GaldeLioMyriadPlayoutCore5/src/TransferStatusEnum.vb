''' <summary>
''' The state of a smart transfer of log playback to another computer
''' </summary>
Public Enum TransferStatusEnum
    None = 0
    Requested = 1
    Accepted = 2
    Completed = 3
    Cancelled = 4
    Failed = 5
End Enum
