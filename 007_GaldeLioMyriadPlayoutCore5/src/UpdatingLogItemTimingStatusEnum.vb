''' <summary>
''' How far a log item timing update has got
''' </summary>
Public Enum UpdatingLogItemTimingStatusEnum
    ''' <summary>No update is running</summary>
    Inactive = 0
    ''' <summary>Reading and checking the timing; nothing written yet</summary>
    PreFirstWrite = 1
    ''' <summary>Dropping, trimming and writing the items' timing</summary>
    Processing = 2
End Enum
