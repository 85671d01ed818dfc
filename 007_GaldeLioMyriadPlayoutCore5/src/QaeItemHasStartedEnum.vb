''' <summary>
''' Starting is 3, declared after FullyStarted. The numbers do not follow start-up order, so do
''' not compare members with less-than or greater-than.
''' </summary>
Public Enum QaeItemHasStartedEnum
    Stopped
    WaitingForSecondary
    FullyStarted
    Starting
    ' The names the playout's code (007) gives these values, and the values only it uses.
    NotStarted = Stopped
End Enum
