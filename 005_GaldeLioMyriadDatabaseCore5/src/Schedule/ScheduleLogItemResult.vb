Namespace Schedule

    ''' <summary>The item chosen for a log line (a Bad item when none passed) and the items turned down.</summary>
    Public Class ScheduleLogItemResult
        Public Sub New(logItem As LogItem, rejectedItems As List(Of RejectedItem))
            Me.LogItem = logItem
            Me.RejectedItems = rejectedItems
        End Sub

        Public ReadOnly Property LogItem As LogItem
        Public ReadOnly Property RejectedItems As List(Of RejectedItem)
    End Class

End Namespace
