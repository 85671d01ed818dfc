Namespace Schedule

    ''' <summary>
    ''' What a clock line keeps, as JSON in ClockItems.Settings, beyond its columns: its title,
    ''' length and scheduler settings.
    ''' </summary>
    Public Class ClockItemSettings

        Public Property ItemTitle As String
        Public Property ActualLength As TimeSpan
        Public Property SchedulerSettings As LogItemSchedulerSettings

        ''' <summary>
        ''' Copies the line's title and length. The scheduler settings are kept only when present
        ''' and HasSettings is true, so a line with empty settings stores Nothing.
        ''' </summary>
        Public Sub ReadFromLogItem(item As LogItem)
            If item Is Nothing Then Return
            ItemTitle = item.ItemTitle
            ActualLength = item.ActualLength
            SchedulerSettings = If(item.SchedulerSettings IsNot Nothing AndAlso item.SchedulerSettings.HasSettings, item.SchedulerSettings, Nothing)
        End Sub

        ''' <summary>
        ''' Writes back only values that are set. An empty title, a zero or negative length, or
        ''' Nothing settings leave the item's own value in place, so an empty instance changes
        ''' nothing.
        ''' </summary>
        Public Sub SetIntoLogItem(item As LogItem)
            If item Is Nothing Then Return
            If Not String.IsNullOrEmpty(ItemTitle) Then item.ItemTitle = ItemTitle
            If ActualLength > TimeSpan.Zero Then item.ActualLength = ActualLength
            If SchedulerSettings IsNot Nothing Then item.SchedulerSettings = SchedulerSettings
        End Sub

    End Class

End Namespace
