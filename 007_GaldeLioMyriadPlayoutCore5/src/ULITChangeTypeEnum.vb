''' <summary>
''' What an AutoFade pass had done to a log item, so it can be restored (UpdateLogItemTiming)
''' </summary>
Public Enum ULITChangeTypeEnum
    None = 0
    Trimmed = 1
    Dropped = 2
End Enum
