''' <summary>
''' The result of refreshing the QAE's active items from the log. Values at or above
''' RemainingItemsUnchanged mean the engine has items to play.
''' </summary>
Public Enum UpdateActiveItemsListResultEnum
    FatallyFailed = -3
    AlreadyRunning = -2
    Cancelled = -1
    NoMoreItems = 0
    RemainingItemsUnchanged = 1
    NoChangesRequired = 2
    ActiveItemsChangedSomething = 3
    OK = 4
End Enum
