Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5

Partial Public Class MyriadLog

    ''' <summary>How a log import, advert merge or hour deletion tells the user what happened.</summary>
    <Flags>
    Public Enum ImportLogReportingEnum
        None = 0
        ''' <summary>Problems and results are shown in message boxes.</summary>
        Messageboxes = 1
        ''' <summary>Only the progress action is updated.</summary>
        ProgressActionOnly = 2
        ''' <summary>A summary goes to the import monitor.</summary>
        ImportSummaryMonitor = 4
        ''' <summary>Nothing is shown when the import succeeds.</summary>
        SilentForSuccess = 8
    End Enum

    ''' <summary>The hours to fill from the station's advert (traffic) logs, and why.</summary>
    Public Class MergeAdvertLogsParams

        Public Sub New(firstHourUtc As Date, lastHourUtc As Date, forceUpdateTimes As Boolean, currentUser As MyriadUser, reason As AutoSchedule.AutoScheduleParams.ReasonEnum)
            Me.FirstHourUtc = firstHourUtc
            Me.LastHourUtc = lastHourUtc
            Me.ForceUpdateTimes = forceUpdateTimes
            Me.CurrentUser = currentUser
            Me.Reason = reason
        End Sub

        Public Property FirstHourUtc As Date
        Public Property LastHourUtc As Date
        ''' <summary>Recalculates the times of the hours the adverts went into.</summary>
        Public Property ForceUpdateTimes As Boolean
        Public Property CurrentUser As MyriadUser
        Public Property Reason As AutoSchedule.AutoScheduleParams.ReasonEnum
        ''' <summary>Replaces the adverts of breaks already filled.</summary>
        Public Property OverWriteExistingBreaks As Boolean
        Public Property SingleProgress As ProgressItem

    End Class

End Class
