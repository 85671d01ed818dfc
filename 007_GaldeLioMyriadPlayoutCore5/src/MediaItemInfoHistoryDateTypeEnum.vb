''' <summary>
''' Two choices, implicitly 0 and 1, so an unset value reads as CurrentTime.
''' </summary>
Public Enum MediaItemInfoHistoryDateTypeEnum
    CurrentTime
    ScheduledLogPosition
End Enum
