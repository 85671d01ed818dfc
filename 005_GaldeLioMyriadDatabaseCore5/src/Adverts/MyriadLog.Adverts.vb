Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.Directory5

''' <summary>
''' The log writes AdvertScheduler makes, done the way MergeAdvertLogAsync fills a break.
''' </summary>
Partial Public Class MyriadLog

    ''' <summary>
    ''' Puts the items in the place of the break's placeholder advert, inside the caller's
    ''' transaction.
    ''' </summary>
    Friend Function ReplaceAdvertPlaceholder(placeholder As LogItem, items As LogItems, cn As SqlConnection, tn As SqlTransaction, silentMode As Boolean) As Boolean
        Return PrvReplaceItemWithItems(placeholder.ItemSequence, items, cn, tn, silentMode)
    End Function

    ''' <summary>
    ''' Retimes an hour whose breaks were filled and marks it as having its adverts merged.
    ''' </summary>
    Friend Sub SetHourAdvertsScheduled(hourUtc As Date, breaksFilled As Boolean, silentMode As Boolean)
        Dim logHourStart = GetSequenceWithHourStartIndex(hourUtc)
        If breaksFilled Then ItemEditedUpdateTimes(logHourStart, Nothing, False, False, silentMode)
        SetHourEditFlags(logHourStart.SequenceBase, LogItemFlagsEnum.HourAdvertsMerged)
    End Sub

    ''' <summary>
    ''' Tells listeners and the history that adverts were scheduled into the hours.
    ''' </summary>
    Friend Sub AdvertsScheduled(firstHourUtc As Date, lastHourUtc As Date, success As Boolean, notes As String)
        If success Then RaiseEvent HoursChangedEvent(Me, firstHourUtc, lastHourUtc, ILog.HoursChangeTypeEnum.AdvertsMerged)
        LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsMerged, firstHourUtc, lastHourUtc, notes,
                                    If(success, EventItem.DirectoryEventStatusEnum.Success, EventItem.DirectoryEventStatusEnum.FailureOrError))
    End Sub

End Class
