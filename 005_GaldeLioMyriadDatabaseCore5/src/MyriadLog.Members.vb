Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

''' <summary>
''' The ILog members that read display items, hour starts and ranges, move items, change hour
''' modes, fill auto hooks, batch timing updates and write the now-playing billboard file.
''' </summary>
Partial Public Class MyriadLog

    ''' <summary>
    ''' How FillLogItemFromMediaItem sets a new item's chain type. A media item's IsSweeper converts
    ''' to it directly (True is -1, a sweeper; False is 0, decided as usual).
    ''' </summary>
    Public Enum FillLogItemChainTypeEnum
        Auto = 0
        ''' <summary>
        ''' Normal and Bed are aliases that share the values of Auto and ForceToSweeper, so they
        ''' compare equal to them and a Select Case cannot tell an alias from the name it copies.
        ''' </summary>
        Normal = Auto
        ForceToSweeper = -1
        Bed = ForceToSweeper
        ''' <summary>
        ''' The item keeps the chain type it has: the scheduler's and editors' fills, which chain
        ''' the item themselves (or leave it be).
        ''' </summary>
        None = 1
        Full = 2
        PreviousAndNext = 3
        LeaveIntact = 4
        ReplaceSingle = 5
        UpdateWithIntroIfNotFoundOrObjectExisted = 6
    End Enum

    ''' <summary>Which log rows GetItemSqlReader returns, around a sequence.</summary>
    Public Enum ItemReaderPositionEnum
        ''' <summary>
        ''' No values are given, so the members run from 0 to 4 in this order, and ExactItem is the
        ''' value of any field that was never set.
        ''' </summary>
        ExactItem
        NextItem
        NextMany
        PreviousItem
        PreviousMany
    End Enum

    Public Delegate Sub PreviewHourStartTimesUpdatedEventHandler(sender As MyriadLog, e As HourStartTimesUpdatedEventArgs)
    Public Delegate Sub HourStartTimesUpdatedEventHandler(sender As MyriadLog, e As HourStartTimesUpdatedEventArgs)

    ''' <summary>The log's columns with the reference of each item's first note, as the display readers take them.</summary>
    Private Const DISPLAY_ITEMS_SQL As String =
        "SELECT [Log].*,[LogNotes].Reference AS FirstNoteReference FROM [Log] " &
        "OUTER APPLY (SELECT TOP 1 Reference FROM [LogNotes] WHERE [LogNotes].LogReference=[Log].Reference) [LogNotes] " &
        "WHERE (([Log].SequenceBase=@StartBase AND [Log].SequenceIndex>=@StartIndex) OR [Log].SequenceBase>@StartBase) " &
        "AND (([Log].SequenceBase=@EndBase AND [Log].SequenceIndex<=@EndIndex) OR [Log].SequenceBase<@EndBase) " &
        "ORDER BY [Log].SequenceBase,[Log].SequenceIndex"

#Region "Reading"

    ''' <summary>
    ''' Failures are never thrown to the caller. A missing start or end, a read that gives Nothing,
    ''' and any exception are each returned as an ObjectResult that carries an empty ReadItemsResult
    ''' and either a message or the exception.
    ''' </summary>
    Public Async Function ReadItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItem.AdditionalInfoEnum, additionalWhereSQL As String) As Task(Of ObjectResult(Of ILog.ReadItemsResult)) Implements ILog.ReadItemsAsync
        ' A SequenceBase of 0 stands for no sequence here and in the other members, so either
        ' bound being 0 ends the call before any database work.
        If startSequence.SequenceBase = 0 Or endSequence.SequenceBase = 0 Then
            Return New ObjectResult(Of ILog.ReadItemsResult)(New ILog.ReadItemsResult, "No start or end sequence")
        End If
        Try
            Dim endReached As Boolean
            ' prvReadItems is synchronous, so it runs on the thread pool. endReached is captured
            ' by the lambda and passed by reference, so the value it sets can be read after the
            ' Await and copied into EndOfLogReached.
            Dim items As LogItems = Await Task.Run(Function() prvReadItems(startSequence, endSequence, 0, additionalInfo, additionalWhereSQL, endReached, True))
            If items Is Nothing Then Return New ObjectResult(Of ILog.ReadItemsResult)(New ILog.ReadItemsResult, "The log items could not be read")
            Return New ObjectResult(Of ILog.ReadItemsResult)(New ILog.ReadItemsResult(items) With {.EndOfLogReached = endReached})
        Catch ex As Exception
            Return New ObjectResult(Of ILog.ReadItemsResult)(New ILog.ReadItemsResult, ex)
        End Try
    End Function

    ''' <summary>The display items (IsDisplayItemOnly) from startSequence to endSequence, or Nothing on failure.</summary>
    Public Async Function ReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, silentMode As Boolean) As Task(Of ILog.ReadItemsResult) Implements ILog.ReadDisplayItemsAsync
        Dim items As LogItems = Await PrvReadDisplayItemsAsync(startSequence, endSequence, silentMode)
        ' A failed read comes back as Nothing rather than as an empty result, so callers can tell
        ' a failure apart from a range that has no items.
        If items Is Nothing Then Return Nothing
        Return New ILog.ReadItemsResult(items)
    End Function

    ''' <summary>
    ''' The display items of the hours from startSequenceBase to endSequenceBase. With
    ''' populateMissingSequences, an hour with no items in the log is given the empty (non-scheduled)
    ''' hour start that GetEmptyLogHour makes.
    ''' </summary>
    Public Async Function ReadDisplayItemsForHoursAsync(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean, silentMode As Boolean) As Task(Of LogItems) Implements ILog.ReadDisplayItemsForHoursAsync
        ' The range starts at index 0 of the first hour and ends at the last index of the end
        ' hour, so whole hours are read. The early return gives the items as they are, with no
        ' gaps filled, when the read fails or when filling is not asked for.
        Dim items As LogItems = Await PrvReadDisplayItemsAsync(New LogItemSequence(startSequenceBase, 0), GetSequencesLastIndex(endSequenceBase), silentMode)
        If items Is Nothing OrElse Not populateMissingSequences Then Return items

        Dim result As New LogItems
        Dim hourUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(startSequenceBase)
        Dim lastHourUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(endSequenceBase)
        ' The loop includes both bounds. For example, with start 10:00, end 12:00 and no items at
        ' 11:00, the result is the 10:00 items, then the empty hour that GetEmptyLogHour makes for
        ' 11:00, then the 12:00 items.
        While hourUtc <= lastHourUtc
            Dim sequenceBase As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
            ' The query orders by base and then by index, so each hour's items keep their log
            ' order when they are added to the result.
            Dim hourItems = items.Where(Function(i) i.SequenceBase = sequenceBase).ToList
            If hourItems.Count > 0 Then
                result.AddItems(hourItems)
            Else
                result.AddItems(GetEmptyLogHour(hourUtc).ToList)
            End If
            hourUtc = hourUtc.AddHours(1)
        End While
        Return result
    End Function

    Private Async Function PrvReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, silentMode As Boolean) As Task(Of LogItems)
        Try
            ' A new connection is opened for each call and disposed by the Using blocks, together
            ' with the command and the reader, even when a Return happens inside them.
            Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync()
                Using command As New SqlCommand(ProcessSqlString(DISPLAY_ITEMS_SQL), connection)
                    command.Parameters.Add("@StartBase", SqlDbType.Int).Value = startSequence.SequenceBase
                    command.Parameters.Add("@StartIndex", SqlDbType.Int).Value = startSequence.SequenceIndex
                    command.Parameters.Add("@EndBase", SqlDbType.Int).Value = endSequence.SequenceBase
                    command.Parameters.Add("@EndIndex", SqlDbType.Int).Value = endSequence.SequenceIndex
                    Using reader As SqlDataReader = Await command.ExecuteReaderAsync()
                        Dim items As New LogItems
                        ' When FillLogDisplayItemsFromSqlReader reports failure, the whole read
                        ' gives Nothing, so callers never see a partly filled list.
                        If Not FillLogDisplayItemsFromSqlReader(items, reader, False, silentMode) Then Return Nothing
                        Return items
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ReportError("reading the log items to display from the database", ex, silentMode)
            Return Nothing
        End Try
    End Function

    ''' <summary>The hour start items of the hours from startHourUtc to endHourUtc, in hour order; Nothing on failure.</summary>
    Public Async Function ReadHourStartItemsAsync(startHourUtc As Date, endHourUtc As Date, ct As CancellationToken, silentMode As Boolean) As Task(Of List(Of ILog.HourStartItem)) Implements ILog.ReadHourStartItemsAsync
        ' Only header rows are read, that is rows with SequenceIndex 0. Both dates are turned into
        ' sequence bases, and both bounds are included.
        Try
            Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(ct)
                Using command As New SqlCommand(ProcessSqlString("SELECT Reference,SequenceBase,Information1,Information2,InformationString3,ItemFlags,ItemTitle,ItemReference,CreatedDateUtc,LastModifiedDateUtc FROM [Log] " &
                                                                 "WHERE SequenceIndex=0 AND SequenceBase>=@StartBase AND SequenceBase<=@EndBase ORDER BY SequenceBase"), connection)
                    command.Parameters.Add("@StartBase", SqlDbType.Int).Value = LogItemSequence.GetSequenceBaseFromUtcDateTime(startHourUtc)
                    command.Parameters.Add("@EndBase", SqlDbType.Int).Value = LogItemSequence.GetSequenceBaseFromUtcDateTime(endHourUtc)
                    Using reader As SqlDataReader = Await command.ExecuteReaderAsync(ct)
                        Dim result As New List(Of ILog.HourStartItem)
                        While Await reader.ReadAsync(ct)
                            Dim hourStart As New ILog.HourStartItem
                            FillHourStartItem(hourStart, reader)
                            result.Add(hourStart)
                        End While
                        Return result
                    End Using
                End Using
            End Using
        Catch ex As OperationCanceledException
            Return Nothing
        Catch ex As Exception
            ReportError("reading the hour start items from the database", ex, silentMode)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The sequence base of the item up to maxOffset items from sequence (backwards when negative),
    ''' going no more than maxHours hours from sequence's hour: the farthest item found, or 0 when
    ''' there is none.
    ''' </summary>
    Public Async Function ReadNearestItemSequenceBaseByOffsetAsync(sequenceBase As LogItemSequence, maxOffset As Integer, maxHours As Integer) As Task(Of Integer) Implements ILog.ReadNearestItemSequenceBaseByOffsetAsync
        ' An offset of 0 asks for no movement, so it returns 0 as if nothing were found. The sign
        ' of maxOffset sets the direction, and the sign of maxHours is dropped.
        If maxOffset = 0 Then Return 0
        Dim forward As Boolean = maxOffset > 0
        Dim limitHourUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase.SequenceBase).AddHours(If(forward, 1, -1) * Math.Abs(maxHours))
        ' The inner query takes up to @Count rows, going outward from the sequence but not past
        ' the limit hour. The outer query reverses their order and keeps the first row, which is
        ' the farthest one found. For example, with maxOffset 3 and only two items before the
        ' limit, the second item's base is returned.
        Dim sql As String = If(forward,
            "SELECT TOP 1 res.SequenceBase FROM (SELECT TOP (@Count) SequenceBase,SequenceIndex FROM [Log] " &
            "WHERE ((SequenceBase=@SequenceBase AND SequenceIndex>@SequenceIndex) OR SequenceBase>@SequenceBase) AND SequenceBase<=@LimitBase " &
            "ORDER BY SequenceBase ASC,SequenceIndex ASC) res ORDER BY res.SequenceBase DESC,res.SequenceIndex DESC",
            "SELECT TOP 1 res.SequenceBase FROM (SELECT TOP (@Count) SequenceBase,SequenceIndex FROM [Log] " &
            "WHERE ((SequenceBase=@SequenceBase AND SequenceIndex<@SequenceIndex) OR SequenceBase<@SequenceBase) AND SequenceBase>=@LimitBase " &
            "ORDER BY SequenceBase DESC,SequenceIndex DESC) res ORDER BY res.SequenceBase ASC,res.SequenceIndex ASC")
        Try
            Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync()
                Using command As New SqlCommand(ProcessSqlString(sql), connection)
                    command.Parameters.Add("@Count", SqlDbType.Int).Value = Math.Abs(maxOffset)
                    command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase.SequenceBase
                    command.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = sequenceBase.SequenceIndex
                    command.Parameters.Add("@LimitBase", SqlDbType.Int).Value = LogItemSequence.GetSequenceBaseFromUtcDateTime(limitHourUtc)
                    Dim found As Object = Await command.ExecuteScalarAsync()
                    ' No row comes back as Nothing or DBNull, and both are mapped to 0, the same
                    ' value that means no sequence elsewhere.
                    Return If(found Is Nothing OrElse IsDBNull(found), 0, CInt(found))
                End Using
            End Using
        Catch ex As Exception
            ReportError("finding the nearest log hour", ex, True)
            Return 0
        End Try
    End Function

#End Region

#Region "Changing"

    ''' <summary>
    ''' Sets the mode of an hour (held in its hour start item's Information1) and records the change
    ''' in the history.
    ''' </summary>
    Public Function ChangeHourMode(sequenceBase As Integer, newHourMode As DbCoreShared.QaeModeEnum, silentMode As Boolean) As Boolean Implements ILog.ChangeHourMode
        ' Information1 of the hour's header row holds the mode. The column is Real, so the enum is
        ' stored as a Single.
        If sequenceBase = 0 Then Return False
        Try
            Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection()
                Using command As New SqlCommand(ProcessSqlString("UPDATE [Log] SET Information1=@HourMode,LastModifiedDateUtc=GETUTCDATE() WHERE SequenceBase=@SequenceBase AND SequenceIndex=0"), connection)
                    command.Parameters.Add("@HourMode", SqlDbType.Real).Value = CSng(newHourMode)
                    command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                    ' An update that changes no rows means no header row exists for that base. The
                    ' call then returns False, and nothing is written to the history and no event
                    ' is raised.
                    If ExecuteNonQueryRetry(command, 5, 250) = 0 Then Return False
                End Using
            End Using
        Catch ex As Exception
            ReportError("changing the mode of the log hour", ex, silentMode)
            Return False
        End Try
        ' The history entry and the hours-changed event both cover the single hour, from start to
        ' end, and are issued only after the update has been written.
        Dim hourUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase)
        LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.ModeChanged, hourUtc, hourUtc, $"Mode: {newHourMode}", Directory5.EventItem.DirectoryEventStatusEnum.Success)
        TriggerHoursChangedEvent(hourUtc, hourUtc, ILog.HoursChangeTypeEnum.PlayMarkers)
        Return True
    End Function

    ''' <summary>
    ''' Moves an item to just before moveToBeforeSequence, keeping the minutes and seconds of its
    ''' reference time in the new hour. Returns the new sequence, or an empty one when it could not
    ''' be moved.
    ''' </summary>
    Public Function MoveLogItem(itemSequence As LogItemSequence, moveToBeforeSequence As LogItemSequence, allowEmptyHourCreation As Boolean, silentMode As Boolean) As LogItemSequence Implements ILog.MoveLogItem
        If itemSequence.Reference = 0 OrElse moveToBeforeSequence.SequenceBase <= 0 Then Return New LogItemSequence
        ' The item is read again from the database so that its old sequence, reference time and
        ' item type come from stored data and not from the caller's copy.
        Dim item As LogItem = ReadItem(itemSequence.Reference, LogItem.AdditionalInfoEnum.None)
        If item Is Nothing Then Return New LogItemSequence
        Dim oldSequence As LogItemSequence = item.ItemSequence
        ' GetInsertSequenceBefore gives the free slot in front of the target. When
        ' allowEmptyHourCreation is set, it may create the hour first. A base of 0 or less means
        ' no slot was found.
        Dim newSequence As LogItemSequence = GetInsertSequenceBefore(moveToBeforeSequence, allowEmptyHourCreation, silentMode)
        If newSequence.SequenceBase <= 0 Then Return New LogItemSequence

        Dim referenceUtc As Date = item.ReferenceDateTimeUtc
        ' Only the hour of day changes, so minutes and seconds are kept. For example, a reference
        ' of 14:23:10 moved into the 16:00 hour has 16 minus 14, that is 2 hours, added and
        ' becomes 16:23:10.
        referenceUtc = referenceUtc.AddHours(LogItemSequence.GetUtcDateTimeFromSequenceBase(newSequence.SequenceBase).Hour - referenceUtc.Hour)
        Try
            Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection()
                Using command As New SqlCommand(ProcessSqlString("UPDATE [Log] SET SequenceBase=@SequenceBase,SequenceIndex=@SequenceIndex,ReferenceDateUtc=@ReferenceDateUtc,LastModifiedDateUtc=GETUTCDATE() WHERE Reference=@Reference"), connection)
                    command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = newSequence.SequenceBase
                    command.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = newSequence.SequenceIndex
                    ' A year before 1900 covers Date.MinValue and other unset dates. These are
                    ' written as NULL, since they fall outside what the SQL DateTime column holds.
                    command.Parameters.Add("@ReferenceDateUtc", SqlDbType.DateTime).Value = If(referenceUtc.Year < 1900, CObj(DBNull.Value), referenceUtc)
                    command.Parameters.Add("@Reference", SqlDbType.Int).Value = itemSequence.Reference
                    If ExecuteNonQueryRetry(command, 5, 250) = 0 Then Return New LogItemSequence
                End Using
            End Using
        Catch ex As Exception
            ReportError($"moving the log item '{item}'", ex, silentMode)
            Return New LogItemSequence
        End Try

        ' The sequence that is returned and sent with the event carries the item's reference,
        ' which GetInsertSequenceBefore's result does not.
        newSequence = New LogItemSequence(newSequence.SequenceBase, newSequence.SequenceIndex, itemSequence.Reference)
        ' The hour the item left is always timed again. The new hour is timed too only when the
        ' move crossed into another hour, which saves a second run for a move inside the same
        ' hour.
        ItemEditedUpdateTimes(oldSequence, item.ItemType, False, True, silentMode)
        If oldSequence.SequenceBase <> newSequence.SequenceBase Then ItemEditedUpdateTimes(newSequence, item.ItemType, False, True, silentMode)
        RaiseEvent ItemChangedEvent(Me, itemSequence.Reference, ILog.ItemChangeTypeEnum.Moved, newSequence)
        Return newSequence
    End Function

    ''' <summary>
    ''' After an item of an hour changed: marks the hour edited (when markHourEdited) and times the
    ''' hour again from its start.
    ''' </summary>
    Friend Sub ItemEditedUpdateTimes(sequence As LogItemSequence, itemType As MyriadItemTypes, forceUpdateTimes As Boolean, markHourEdited As Boolean, silentMode As Boolean)
        ' A base of 0 or less means there is no hour, so nothing is marked and nothing is timed.
        If sequence.SequenceBase <= 0 Then Return
        If markHourEdited Then
            Try
                Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection()
                    ' The bitwise OR adds HourEdited to ItemFlags and keeps the other flags of the
                    ' header row.
                    Using command As New SqlCommand(ProcessSqlString("UPDATE [Log] SET ItemFlags=ItemFlags | @HourEdited WHERE SequenceBase=@SequenceBase AND SequenceIndex=0"), connection)
                        command.Parameters.Add("@HourEdited", SqlDbType.Int).Value = CInt(LogItemFlagsEnum.HourEdited)
                        command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequence.SequenceBase
                        ExecuteNonQueryRetry(command, 5, 250)
                    End Using
                End Using
            Catch ex As Exception
                ' A failed mark is reported but does not stop the work. The hour is still timed
                ' after it.
                ReportError("marking the log hour as edited", ex, silentMode)
            End Try
        End If
        ' Timing always starts at index 0 from the hour's own start time. The whole duration of
        ' the hour is worked out again when the caller forces it or when the changed item is the
        ' hour start itself.
        Dim timing As New ILog.UpdateStartTimesStructure With {
            .StartSequenceBase = sequence.SequenceBase,
            .StartSequenceIndex = 0,
            .BaseStartDateTimeUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(sequence.SequenceBase),
            .RecalculateEntireHourDuration = forceUpdateTimes OrElse itemType = MyriadItemTypes.HourStart,
            .UseAutoFadeInfo = True,
            .WriteTimingChanges = True}
        ' The call goes through UpdateHourStartTimes and not straight to PrvUpdateHourStartTimes,
        ' so during a bulk change the hour is only queued.
        UpdateHourStartTimes(timing, silentMode)
    End Sub

    ''' <summary>
    ''' A shorthand overload that always marks the hour edited and never forces a full
    ''' recalculation.
    ''' </summary>
    Friend Sub ItemEditedUpdateTimes(sequenceBase As Integer, sequenceIndex As Integer, itemType As MyriadItemTypes, silentMode As Boolean)
        ItemEditedUpdateTimes(New LogItemSequence(sequenceBase, sequenceIndex), itemType, False, True, silentMode)
    End Sub

#End Region

#Region "Timing and bulk changes"

    Public Function GetBulkChangeManager() As ILog.BulkChangeManager Implements ILog.GetBulkChangeManager
        Return New ILog.BulkChangeManager(Me)
    End Function

    ''' <summary>From now until FinishBulkChange, hour timing updates are held back and run once each at the finish.</summary>
    Public Sub BeginBulkChange() Implements ILog.BeginBulkChange
        _IsBulkChangeActive = True
    End Sub

    Public Sub FinishBulkChange() Implements ILog.FinishBulkChange
        ' The flag is cleared before the backlog is drained. From that point any new timing
        ' request from UpdateHourStartTimes runs at once instead of joining a backlog that has
        ' already been taken.
        _IsBulkChangeActive = False
        Dim backLog As List(Of LogItemSequence)
        SyncLock _UpdateHourStartTimesBackLog
            ' The backlog is copied and cleared while the lock is held, and the hours are timed
            ' after the lock is released. This keeps other threads that add to the backlog from
            ' waiting for the timing runs.
            backLog = _UpdateHourStartTimesBackLog.ToList
            _UpdateHourStartTimesBackLog.Clear()
        End SyncLock
        For Each hourStart In backLog
            Dim timing As New ILog.UpdateStartTimesStructure With {
                .StartSequenceBase = hourStart.SequenceBase,
                .BaseStartDateTimeUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(hourStart.SequenceBase),
                .RecalculateEntireHourDuration = True,
                .UseAutoFadeInfo = True,
                .WriteTimingChanges = True}
            ' Each queued hour is timed once, from its start, with a full recalculation and in
            ' silent mode. Any other settings the original requests carried are not kept.
            PrvUpdateHourStartTimes(timing, True)
        Next
        ' A single event with reference 0 and no sequence tells listeners that the whole batch is
        ' done.
        RaiseEvent ItemChangedEvent(Me, 0, ILog.ItemChangeTypeEnum.BulkChangeFinished, Nothing)
    End Sub

    ''' <summary>
    ''' Times an hour (PrvUpdateHourStartTimes); during a bulk change the hour is only noted, and
    ''' timed when the change finishes.
    ''' </summary>
    Public Function UpdateHourStartTimes(ByRef params As ILog.UpdateStartTimesStructure, silentMode As Boolean) As Boolean Implements ILog.UpdateHourStartTimes
        ' A request with StartSequenceBase 0 is never queued. It goes straight to
        ' PrvUpdateHourStartTimes even during a bulk change.
        If _IsBulkChangeActive AndAlso params.StartSequenceBase <> 0 Then
            Dim hourStart As New LogItemSequence(params.StartSequenceBase, 0)
            SyncLock _UpdateHourStartTimesBackLog
                ' The Contains check keeps an hour from being queued twice. The True that is
                ' returned means only that the hour was noted, and params is not changed on this
                ' path.
                If Not _UpdateHourStartTimesBackLog.Contains(hourStart) Then _UpdateHourStartTimesBackLog.Add(hourStart)
            End SyncLock
            Return True
        End If
        Return PrvUpdateHourStartTimes(params, silentMode)
    End Function

#End Region

#Region "Auto hooks"

    ''' <summary>
    ''' Fills an auto hook's media list with the hooks of the items that follow it in the log, as
    ''' its settings (InformationString(1), else the station's defaults) and the station's choice of
    ''' item kinds say: the start item, the hooks with separators between them, then the end item.
    ''' Sets MediaList and ActualLength; False when there is nothing to hook.
    ''' </summary>
    Public Function PopulateAutoHookLogItem(item As LogItem, silentMode As Boolean) As Boolean Implements ILog.PopulateAutoHookLogItem
        If item Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Return False
        Dim hookParams As AutoHookParams = Nothing
        Try
            ' Settings that are missing leave hookParams as Nothing, because an empty string
            ' deserializes to Nothing. Unreadable JSON is noted and also leaves it Nothing, so
            ' both cases fall back to the station defaults below, or to new AutoHookParams.
            hookParams = JsonConvert.DeserializeObject(Of AutoHookParams)(If(item.InformationString(1), ""))
        Catch ex As Exception
            ___BRDebug.Append($"Auto hook settings not readable: {ex.Message}", DebugMode.Normal, DebugIndent.None)
        End Try
        If hookParams Is Nothing Then hookParams = If(_StationSettings?.AutoHooks?.Defaults, New AutoHookParams)

        Dim startSequence As LogItemSequence = item.ItemSequence
        ' An item that is not yet in the log has base 0. The search then starts from the
        ' hour-start position of the hour its reference time falls in.
        If startSequence.SequenceBase = 0 Then startSequence = GetSequenceWithHourStartIndex(item.ReferenceDateTimeUtc)
        Dim hookedItems As MediaList = ReadItemsWithHooks(startSequence.SequenceBase, startSequence.SequenceIndex, hookParams.StopAtNextHook, hookParams.NumberHours, silentMode)
        If hookedItems Is Nothing Then
            ___BRDebug.Append($"No items to hook after {startSequence}", DebugMode.Normal, DebugIndent.None)
            Return False
        End If

        ' The media engine builds the final list from the hooked media, the settings and the
        ' item's estimated start. If it gives Nothing, the item's MediaList and ActualLength are
        ' left unchanged.
        Dim hookList As MediaList = _MyriadDatabase.Media.CreateAutoHookList(hookedItems, hookParams, startSequence.SequenceBase, item.EstimatedStartDateTimeUtc, silentMode)
        If hookList Is Nothing Then Return False
        item.MediaList = hookList
        item.ActualLength = hookList.TotalLength
        Return True
    End Function

    ''' <summary>
    ''' The media of the items after a sequence (within numberHours hours of its hour, and up to the
    ''' next auto hook when stopAtNextHook) whose kind the station hooks and whose media has a
    ''' hook, in log order; Nothing when there are none.
    ''' </summary>
    Private Function ReadItemsWithHooks(sequenceBase As Integer, sequenceIndex As Integer, stopAtNextHook As Boolean, numberHours As Integer, silentMode As Boolean) As MediaList
        Dim kinds As StationSettings.AutoHookSettingsClass = If(_StationSettings?.AutoHooks, New StationSettings.AutoHookSettingsClass)
        Dim firstSequence As New LogItemSequence With {.SequenceBase = sequenceBase, .SequenceIndex = sequenceIndex}
        ' A numberHours of less than 1 counts as 1. For example, with a base at 10:00 and
        ' numberHours 3, lastHourUtc is 12:00, and items up to the last index of the 12:00 hour
        ' are read.
        Dim lastHourUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).AddHours(Math.Max(numberHours, 1) - 1)
        ' The media items are read with the log items, because the Hook length of each one is
        ' checked below.
        Dim following As LogItems = ReadItems(firstSequence, GetSequenceWithLastIndex(lastHourUtc), LogItem.AdditionalInfoEnum.MediaItem, "", silentMode)
        If following Is Nothing Then Return Nothing

        Dim hooked As New MediaList With {.HookMode = True}
        For Each candidate In following
            ' The read includes the starting sequence itself, so this check skips the hook item
            ' and anything not after it.
            If Not candidate.ItemSequence.IsAfter(sequenceBase, sequenceIndex) Then Continue For
            If candidate.ItemType = MyriadItemTypes.AutoHook Then
                ' Other auto hooks are never hooked themselves. With stopAtNextHook set, the first
                ' one ends the list.
                If stopAtNextHook Then Exit For
                Continue For
            End If
            ' Items with no media, or whose media has no hook length, are left out before their
            ' kind is checked.
            If candidate.MediaItem Is Nothing OrElse Not candidate.MediaItem.Hook.HasLength Then Continue For
            ' Each entry keeps the log item's reference with its media, in log order.
            If IsHookedKind(candidate.ItemType, kinds) Then hooked.AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.Hook, candidate.MediaItem, candidate.Reference))
        Next
        If hooked.Items.Count = 0 Then Return Nothing
        Return hooked
    End Function

    ''' <summary>
    ''' Any item type not listed in the cases, such as an hour start, is never hooked, whatever the
    ''' settings say.
    ''' </summary>
    Private Shared Function IsHookedKind(itemType As MyriadItemTypes, kinds As StationSettings.AutoHookSettingsClass) As Boolean
        Select Case itemType
            Case MyriadItemTypes.Song
                Return kinds.IncludeSongs
            Case MyriadItemTypes.Link, MyriadItemTypes.VoiceLink
                Return kinds.IncludeLinks
            Case MyriadItemTypes.Advert, MyriadItemTypes.SplitAdvert
                Return kinds.IncludeAdverts
            Case MyriadItemTypes.NewsStory, MyriadItemTypes.NewsMedia
                Return kinds.IncludeNews
            Case MyriadItemTypes.BasicMediaItem
                Return kinds.IncludeMediaItems
            Case Else
                Return False
        End Select
    End Function

#End Region

#Region "Hour flags"

    ''' <summary>
    ''' Sets edit flags on an hour's header row (SequenceIndex 0), keeping its other flags, as
    ''' ClearHourEditFlagsAsync clears them. False (after reporting) when it could not be written.
    ''' </summary>
    Public Function SetHourEditFlags(sequenceBase As Integer, flagsToSet As LogItemFlagsEnum, Optional silentMode As Boolean = True) As Boolean
        ' The hour is named by its base alone. A base of 0 or less returns False without reporting
        ' anything.
        If sequenceBase <= 0 Then Return False
        Try
            Using cn = _MyriadDatabase.GetNewDbConnection(False)
                ' This command uses _TableName directly and does not pass through
                ' ProcessSqlString. It also records this location's id as the last editor.
                Using cm As New SqlCommand("UPDATE [" & _TableName & "] SET ItemFlags=ItemFlags | @FlagsToSet, LastEditLocationId=@LastEditLocationId,LastModifiedDateUtc=GETUTCDATE()" &
                                           " WHERE SequenceBase=@SequenceBase AND SequenceIndex=0", cn)
                    cm.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                    cm.Parameters.Add("@FlagsToSet", SqlDbType.Int).Value = flagsToSet
                    cm.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                    DatabaseFn.ExecuteNonQueryRetry(cm, 5, 10)
                End Using
            End Using
            ' The count of affected rows is not checked, so True is returned even when no header
            ' row matched.
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"updating the hour flags for '{LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).ToLocalTime.ToString("g")}'", ex, silentMode)
            Return False
        End Try
    End Function

#End Region

#Region "Main log files"

    ''' <summary>
    ''' Reads a main log file of the station (any kind ScheduledLogFile knows), with fileDateTime
    ''' as the date of logs whose lines carry only times. Nothing when the file is missing or
    ''' cannot be read.
    ''' </summary>
    Private Function ReadMainLogFile(fileName As String, fileDateTime As Date) As ScheduledLogFile
        If String.IsNullOrEmpty(fileName) OrElse Not File.Exists(fileName) Then Return Nothing
        ' LoadFileAsync is waited on synchronously through GetAwaiter.GetResult, which blocks the
        ' calling thread until the load ends. Only the date part of fileDateTime is passed to it.
        Dim logFile As New ScheduledLogFile(_MyriadDatabase, StationId, False)
        If Not logFile.LoadFileAsync(fileName, fileDateTime.Date, True, ScheduledLogFile.LoadPeriodEnum.All).GetAwaiter.GetResult() Then Return Nothing
        Return logFile
    End Function

#End Region

#Region "Results"

    Partial Public Structure MergeAdvertLogResult
        ''' <summary>What the merge did, for a progress caption.</summary>
        Public Function GetResultsString() As String
            ' For example, 12 breaks found, 10 of them filled, and 48 adverts merged produce "12
            ' breaks found, 10 filled, 48 adverts merged".
            Return $"{TotalBreaksFound} breaks found, {TotalBreaksFilled} filled, {TotalAdvertsMerged} adverts merged"
        End Function
    End Structure

#End Region

#Region "Billboard"

    ''' <summary>
    ''' Writes the items now playing and next, in order, to the station's now-playing billboard file
    ''' (StationSettings.GetNowPlayingBillboardFilename) in the background.
    ''' </summary>
    Public Sub WriteBillboardFileAsync(logItemsToSend As List(Of LogItem)) Implements ILog.WriteBillboardFileAsync
        Dim filename As String = StationSettings?.GetNowPlayingBillboardFilename()
        ' A station with no billboard file name, or a call with no list, writes nothing and
        ' reports nothing.
        If String.IsNullOrEmpty(filename) OrElse logItemsToSend Is Nothing Then Return
        ' The XML is built on the caller's thread, so the items' values are read before the method
        ' returns. Only saving the file is left to the background.
        Dim billboard As New XElement("nowPlaying",
            New XAttribute("stationId", StationId),
            New XAttribute("writtenUtc", Date.UtcNow.ToString("o")),
            logItemsToSend.Select(Function(logItem, position) New XElement("item",
                New XAttribute("position", position),
                New XElement("itemType", logItem.ItemType),
                New XElement("title", If(logItem.ItemTitle, "")),
                New XElement("artists", String.Join(", ", logItem.Artists.Select(Function(a) a.ArtistName))),
                New XElement("mediaId", logItem.MediaId),
                New XElement("estimatedStartUtc", logItem.EstimatedStartDateTimeUtc.ToString("o")),
                New XElement("length", logItem.ActualLength.ToString()))))
        ' The task is not awaited. The method returns at once, and any failure to create the
        ' folder or save the file is reported silently inside the task.
        Task.Run(Sub()
                     Try
                         ' CreateDirectory does nothing when the folder already exists, so every
                         ' write can call it safely before saving.
                         Directory.CreateDirectory(Path.GetDirectoryName(filename))
                         billboard.Save(filename)
                     Catch ex As Exception
                         ReportError($"writing the now-playing billboard file '{filename}'", ex, True)
                     End Try
                 End Sub)
    End Sub

#End Region

End Class
