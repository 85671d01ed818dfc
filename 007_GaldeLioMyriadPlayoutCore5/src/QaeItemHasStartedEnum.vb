''' <summary>
''' Starting is 3, declared after FullyStarted. The numbers do not follow start-up order, so do
''' not compare members with less-than or greater-than.
''' </summary>
Public Enum QaeItemHasStartedEnum
    Stopped
    WaitingForSecondary
    FullyStarted
    Starting
End Enum
