Namespace Schedule

    ''' <summary>The hour start of a scheduled hour, remembering the clock it was made from.</summary>
    Public Class LogItemWithClockInfo
        Inherits LogItem

        Public Property OriginalClock As Clock
    End Class

End Namespace
