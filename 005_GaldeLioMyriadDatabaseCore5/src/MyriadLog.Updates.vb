' The code keeps the station log table in step with split timing, lock rules, deletes and copies.
' WriteSplitBreakLength finds one Break row by its UTC reference time and stores its lengths and a
' Good/Bad status. SetSplitGroupLength updates every SplitGroup row with a group id inside a
' sequence window. IsItemLocked decides whether an edit or an insert-before must be refused, and
' PrvDeleteItem removes an item's rows inside a caller's transaction. CopyItem inserts a copy at a
' new position. The database methods retry through DatabaseFn, report failures through ___BRDebug,
' return False on caught errors and raise ItemChangedEvent only when rows change.
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Data.SqlClient
Imports System.Windows

Partial Public Class MyriadLog
    Implements ILog
    Implements ComponentModel.INotifyPropertyChanged

#Region "Control/Config Properties"

#End Region

#Region "Updates Methods"

    ''' <summary>
    ''' Works in two steps on one connection: it looks up the log Reference of the Break row at the
    ''' break's UTC time, then updates that row's lengths and status. It returns True only when the
    ''' UPDATE changed at least one row.
    ''' </summary>
    Public Function WriteSplitBreakLength(splitBreak As SplitBreak, silentMode As Boolean) As Boolean
        If splitBreak Is Nothing Then Return False

        Const MethodDebugLevel As DebugMode = DebugMode.Maximum

        ___BRDebug.EnterMethod2(MethodDebugLevel, $"breakDateUtc: {splitBreak.BreakDateTimeUtc.ToString}, longestLength: {splitBreak.LongestLength.ToString}")

        'need the BreakDate as well as the length
        If splitBreak.BreakDateTimeUtc <= New Date Then
            ___BRDebug.ExitMethod2(MethodDebugLevel, $"No breakDate")
            Return False
        End If

        Try
            Using cn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                'get the item's reference
                Dim logReference As Integer = 0
                ' The lookup has its own Try so a failure is reported as a read error and the
                ' method returns before any UPDATE is attempted.
                Try
                    Using cmdGetLogReference As New SqlCommand("SELECT [Reference] from [" & _TableName & "] WHERE [ReferenceDateUtc]=@breakDate and ItemType=@ItemType", cn)
                        ' The value passes through ToUniversalTime: a Utc value is kept, while a
                        ' Local or Unspecified value is shifted from local time. The column is
                        ' compared for exact equality, so the time must match the stored
                        ' ReferenceDateUtc to the tick that DateTime2 keeps.
                        cmdGetLogReference.Parameters.Add("@breakDate", SqlDbType.DateTime2).Value = splitBreak.BreakDateTimeUtc.ToUniversalTime
                        cmdGetLogReference.Parameters.Add("@ItemType", SqlDbType.Int).Value = MyriadItemTypes.Break
                        logReference = CInt(DatabaseFn.ExecuteScalarRetry(cmdGetLogReference, 5, 250))
                    End Using

                    ' A Reference of 0 is treated as no matching Break row, and nothing is
                    ' updated.
                    If logReference = 0 Then
                        ___BRDebug.ExitMethod2(MethodDebugLevel, $"Not found in Log")
                        Return False
                    End If
                Catch ex As Exception
                    ___BRDebug.ReportError($"reading the Split Break Log Item ({splitBreak.BreakDateTimeUtc.ToString}) reference from the database", ex, True)

                    ___BRDebug.ExitMethod2(MethodDebugLevel, "")

                    Return False
                End Try

                'update the log item
                Dim cmdUpdateSql As String = "UPDATE [" & _TableName & "] " &
                " SET ActualLength=@actualLength,Information5=@information5,Information6=@information6, ItemStatus=@itemStatus," &
                " LastEditLocationId=@LastEditLocationId," &
                " LastModifiedDateUtc = GETUTCDATE()" &
                " WHERE [Reference]=@logReference and (ActualLength<>@actualLength OR ItemStatus<>@ItemStatus)"
                Using cmd As New SqlClient.SqlCommand(cmdUpdateSql, cn)
                    cmd.Parameters.Add("@logReference", SqlDbType.Int).Value = logReference
                    ' Lengths are stored as seconds in float columns. For example, an effective
                    ' length of 2 minutes 30.5 seconds is written as 150.5, and shortest and
                    ' longest go into Information5 and Information6.
                    cmd.Parameters.Add("@actualLength", SqlDbType.Float).Value = splitBreak.EffectiveLength.TotalSeconds
                    cmd.Parameters.Add("@information5", SqlDbType.Float).Value = splitBreak.ShortestLength.TotalSeconds
                    cmd.Parameters.Add("@information6", SqlDbType.Float).Value = splitBreak.LongestLength.TotalSeconds
                    ' The status is Good only for a positive effective length. A zero or negative
                    ' TimeSpan marks the row Bad, and the whole ItemStatus value is replaced, not
                    ' just these flags.
                    cmd.Parameters.Add("@itemStatus", SqlDbType.Int).Value = If(splitBreak.EffectiveLength.TotalSeconds > 0,
                                                                                LogItemStatusEnum.Good, LogItemStatusEnum.Bad)
                    cmd.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                    Try
                        Dim recordsUpdated As Integer = DatabaseFn.ExecuteNonQueryRetry(cmd, 5, 10)

                        ' The event carries the row's log reference and the SplitBreak itself, so
                        ' listeners can refresh that one item.
                        If recordsUpdated > 0 Then RaiseEvent ItemChangedEvent(Me, logReference, ILog.ItemChangeTypeEnum.SplitBreakLengthUpdated, splitBreak)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, $"recordsUpdated: {recordsUpdated.ToString}")

                        Return (recordsUpdated > 0)
                    Catch ex As SqlException
                        ___BRDebug.ReportError($"setting the Split Break Log Item ({splitBreak.BreakDateTimeUtc.ToString}) Length To {splitBreak.EffectiveLength} in the SQL database", ex, True)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, "")

                        Return False
                    Catch ex As Exception
                        ___BRDebug.ReportError($"setting the Split Break Log Item ({splitBreak.BreakDateTimeUtc.ToString}) Length To {splitBreak.EffectiveLength} in the database", ex, True)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, "")

                        Return False
                    Finally
                        ' Finally closes the connection on every exit from this block, including
                        ' the early Returns, before Using disposes it.
                        cn.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection To the database To Set the Split Break Log Item ({splitBreak.BreakDateTimeUtc.ToString}) length To {splitBreak.EffectiveLength.ToString}", ex, True)

            ___BRDebug.ExitMethod2(MethodDebugLevel, "")

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates every SplitGroup row whose Information1 holds the group id, from itemSequence onward
    ''' for StationSettings.Split.NumberHoursToQuery hours. The title, lengths and status flags are
    ''' written in one statement, and the method returns True if any row changed.
    ''' </summary>
    Public Function SetSplitGroupLength(itemSequence As LogItemSequence, splitGroup As SplitGroup, silentMode As Boolean) As Boolean
        If splitGroup Is Nothing Then Return False

        Const MethodDebugLevel As DebugMode = DebugMode.Maximum

        ___BRDebug.EnterMethod2(MethodDebugLevel, $"itemSequence: {itemSequence.ToString}, groupId: {splitGroup.GroupId.ToString}, longestLength: {splitGroup.LongestLength.ToString}")

        'need the GroupITem Id
        If splitGroup.GroupId <= 0 Then
            ___BRDebug.ExitMethod2(MethodDebugLevel, $"No groupId")
            Return False
        End If

        Try
            Using cn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Dim cmdUpdateStem As String = "UPDATE [" & _TableName & "]  SET ItemTitle=@itemTitle, ActualLength=@actualLength,Information5=@information5,Information6=@information6"
                ' In T-SQL, ~ binds tightest and & and | are evaluated left to right, so this is
                ' (ItemStatus & ~clear) | add. Other bits survive: a status holding Bad plus some
                ' other flag X becomes Good plus X when the length is positive.
                cmdUpdateStem += ", ItemStatus=ItemStatus &~ @StatusFlagsToClear | @StatusFlagsToAdd"
                cmdUpdateStem += ", LastEditLocationId=@LastEditLocationId, LastModifiedDateUtc = GETUTCDATE() " &
                    "WHERE ItemType=@itemType And Information1=@groupId  And " &
                    "((([SequenceBase]=@sequenceBaseStart And [SequenceIndex]>=@sequenceIndexStart) Or [SequenceBase]>@sequenceBaseStart) And SequenceBase<=@sequenceBaseEnd)"
                Using cmd As New SqlClient.SqlCommand(cmdUpdateStem, cn)
                    cmd.Parameters.Add("@itemTitle", SqlDbType.NVarChar).Value = splitGroup.GroupTitle
                    cmd.Parameters.Add("@itemType", SqlDbType.Int).Value = MyriadItemTypes.SplitGroup
                    cmd.Parameters.Add("@groupId", SqlDbType.Int).Value = splitGroup.GroupId
                    cmd.Parameters.Add("@actualLength", SqlDbType.Float).Value = splitGroup.EffectiveLength.TotalSeconds
                    cmd.Parameters.Add("@information5", SqlDbType.Float).Value = splitGroup.ShortestLength.TotalSeconds
                    cmd.Parameters.Add("@information6", SqlDbType.Float).Value = splitGroup.LongestLength.TotalSeconds
                    ' A positive effective length swaps Bad for Good. Zero or negative swaps Good
                    ' for Bad, so the same row never keeps both flags after this update.
                    If splitGroup.EffectiveLength.TotalSeconds > 0 Then
                        cmd.Parameters.Add("@StatusFlagsToClear", SqlDbType.Int).Value = LogItemStatusEnum.Bad
                        cmd.Parameters.Add("@StatusFlagsToAdd", SqlDbType.Int).Value = LogItemStatusEnum.Good
                    Else
                        cmd.Parameters.Add("@StatusFlagsToClear", SqlDbType.Int).Value = LogItemStatusEnum.Good
                        cmd.Parameters.Add("@StatusFlagsToAdd", SqlDbType.Int).Value = LogItemStatusEnum.Bad
                    End If
                    cmd.Parameters.Add("@sequenceBaseStart", SqlDbType.Int).Value = itemSequence.SequenceBase
                    cmd.Parameters.Add("@sequenceIndexStart", SqlDbType.Int).Value = itemSequence.SequenceIndex
                    ' The end base is found by adding the configured hours to the start base's UTC
                    ' time and converting back. For example, with 6 hours, a start base at 10:00
                    ' UTC gives the base that covers 16:00 UTC.
                    cmd.Parameters.Add("@sequenceBaseEnd", SqlDbType.Int).Value = LogItemSequence.GetSequenceBaseFromUtcDateTime(itemSequence.SequenceBaseDateTimeUtc.AddHours(StationSettings.Split.NumberHoursToQuery))
                    cmd.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                    Try
                        Dim recordsUpdated As Integer = DatabaseFn.ExecuteNonQueryRetry(cmd, 5, 10)

                        ' Several rows may change, so no single log reference is passed (0).
                        ' Listeners get the SplitGroup instead. There is no "value changed" filter
                        ' here, so every matching row counts as updated even if its values were
                        ' already equal.
                        If recordsUpdated > 0 Then RaiseEvent ItemChangedEvent(Me, 0, ILog.ItemChangeTypeEnum.SplitGroupLengthUpdated, splitGroup)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, $"recordsUpdated: {recordsUpdated.ToString}")

                        Return (recordsUpdated > 0)
                    Catch ex As SqlException
                        ___BRDebug.ReportError($"setting the Split Group Log Item ({splitGroup.GroupId.ToString}) Length To {splitGroup.EffectiveLength} in the SQL database", ex, True)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, "")

                        Return False
                    Catch ex As Exception
                        ___BRDebug.ReportError($"setting the Split Group Log Item ({splitGroup.GroupId.ToString}) Length To {splitGroup.EffectiveLength} in the database", ex, True)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, "")

                        Return False
                    Finally
                        ' Closes the connection on every exit from the update block, the same
                        ' pattern as the break update.
                        cn.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection To the database To Set the Split Group Log Item ({splitGroup.GroupId.ToString}) length To {splitGroup.EffectiveLength.ToString}", ex, True)

            ___BRDebug.ExitMethod2(MethodDebugLevel, "")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the requested action must be refused, and shows a message first unless
    ''' silentMode is set. Inserting before an item is refused only while it is playing at a
    ''' location, because the Locked flag does not stop insertion. Altering is refused for the
    ''' Locked flag or for playing.
    ''' </summary>
    Public Shared Function IsItemLocked(logItem As LogItem, insertingBefore As Boolean, silentMode As Boolean) As Boolean
        ' A missing item is reported as not locked, so the caller's own null handling decides what
        ' happens next.
        If logItem Is Nothing Then Return False

        With logItem
            If insertingBefore = True Then
                If (.PlayingLocation <> 0 And .PlayingState = LogItemPlayingStateEnum.Playing) Then
                    If Not silentMode Then MessageBox.Show(String.Format("You cannot insert before '{0}' because Myriad has locked it for playback.", .SimpleSummary),
                                                           "Item Locked", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return True
                End If
            Else
                If (.ItemFlags And LogItemFlagsEnum.Locked) <> 0 Or (.PlayingLocation <> 0 And .PlayingState = LogItemPlayingStateEnum.Playing) Then
                    If Not silentMode Then
                        ' The message follows the playing state, not the reason the check failed.
                        ' An item with the Locked flag whose state is Playing but whose
                        ' PlayingLocation is 0 still gets the "currently playing" text.
                        If .PlayingState = LogItemPlayingStateEnum.Playing Then
                            MessageBox.Show(String.Format("You cannot alter '{0}' because it is currently playing.", logItem.SimpleSummary),
                                            "Item Locked", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Else
                            MessageBox.Show(String.Format("You cannot alter '{0}' because it is locked.", logItem.SimpleSummary),
                                            "Item Locked", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        End If
                    End If

                    Return True
                End If
            End If
        End With

        Return False
    End Function

    ''' <summary>
    ''' Applies the same rules as the LogItem overload, for callers that hold only the raw flags,
    ''' location and state. The messages are generic because no item summary is available, and the
    ''' edit message does not tell locked apart from playing.
    ''' </summary>
    Public Shared Function IsItemLocked(ByVal itemFlags As LogItemFlagsEnum, ByVal playingLocation As Integer, ByVal playingState As LogItemPlayingStateEnum, insertingBefore As Boolean, silentMode As Boolean) As Boolean
        If insertingBefore = True Then
            If (playingLocation <> 0 And playingState = LogItemPlayingStateEnum.Playing) Then
                If Not silentMode Then MessageBox.Show("You cannot insert before this item because Myriad has locked it for playback.",
                                                       "Item Locked", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return True
            End If
        Else
            If (itemFlags And LogItemFlagsEnum.Locked) <> 0 Or (playingLocation <> 0 And playingState = LogItemPlayingStateEnum.Playing) Then
                If Not silentMode Then MessageBox.Show("You cannot alter this item because it Is locked.",
                                                       "Item Locked", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return True
            End If
        End If

        Return False
    End Function

#Region "Private Delete Methods"

    ''' <summary>
    ''' Deletes the log row, then its notes, then this station's rejected-item history, all on the
    ''' caller's connection and transaction. It stops at the first failing statement and returns
    ''' False; what happens to deletes already made depends on how the caller ends tn.
    ''' </summary>
    Private Function PrvDeleteItem(ByVal reference As Integer, ByVal cn As SqlConnection, tn As SqlTransaction, ByVal silentMode As Boolean) As Boolean
        Const MethodDebugLevel As DebugMode = DebugMode.Normal

        ___BRDebug.EnterMethod(MethodDebugLevel, $"logReference {reference}")

        'Delete from the Log table
        Using cmdDeleteFromLog As New SqlClient.SqlCommand("DELETE FROM [" & _TableName & "] WHERE [Reference]=@Reference", cn, tn)
            cmdDeleteFromLog.Parameters.Add("@Reference", SqlDbType.Int).Value = reference

            Try
                ' The row count is ignored, so a reference with no matching rows still counts as
                ' success for each of the three deletes.
                DatabaseFn.ExecuteNonQueryRetry(cmdDeleteFromLog, 5, 10)
            Catch ex As Exception
                'report the error
                ___BRDebug.ReportError("deleting the item from the Log", ex, silentMode)

                ___BRDebug.ExitMethod()

                Return False
            End Try
        End Using

        'Delete the log item notes itself
        ___BRDebug.Append("Delete the log item notes itself", MethodDebugLevel, DebugIndent.None)

        ' Notes are keyed by LogReference, not Reference, so they are removed separately from the
        ' log row.
        Using cmdDeleteFromList As New SqlClient.SqlCommand("DELETE FROM [" & _NotesTableName & "] WHERE [LogReference]=@LogReference", cn, tn)
            cmdDeleteFromList.Parameters.Add("@LogReference", SqlDbType.Int).Value = reference

            Try
                DatabaseFn.ExecuteNonQueryRetry(cmdDeleteFromList, 5, 10)
            Catch ex As Exception
                'report the error
                ___BRDebug.ReportError("deleting the item's notes from the Log", ex, silentMode)

                ___BRDebug.ExitMethod()

                Return False
            End Try
        End Using

        'Delete Rejected Items itself
        ___BRDebug.Append("Delete Rejected Items itself", MethodDebugLevel, DebugIndent.None)

        ' Rejected-item history is shared across stations, so the delete is limited to _StationId
        ' as well as the log reference.
        Using cmdRejectedItems As New SqlClient.SqlCommand("DELETE FROM [ScheduledRejectedItems] WHERE [StationId]=@StationId AND [LogReference]=@LogReference", cn, tn)
            cmdRejectedItems.Parameters.Add("@StationId", SqlDbType.Int).Value = _StationId
            cmdRejectedItems.Parameters.Add("@LogReference", SqlDbType.Int).Value = reference

            Try
                DatabaseFn.ExecuteNonQueryRetry(cmdRejectedItems, 5, 10)
            Catch ex As Exception
                'report the error
                ___BRDebug.ReportError("deleting the item's rejected item history from the Log", ex, silentMode)

                ___BRDebug.ExitMethod()

                Return False
            End Try
        End Using

        ___BRDebug.ExitMethod("Success")

        'If we got this far we're should be fine
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Reads the full source item, works out the position just before copyToBeforeSequence, and
    ''' inserts a copy there. It then writes the copy's notes, updates edit times and raises a
    ''' Copied event. It returns True only when the insert returned a new reference.
    ''' </summary>
    Public Function CopyItem(ByVal sourceReference As Integer, copyToBeforeSequence As LogItemSequence, allowEmptyHourCreation As Boolean, silentMode As Boolean) As Boolean Implements ILog.CopyItem
        Const MethodDebugLevel As DebugMode = DebugMode.Normal

        ___BRDebug.EnterMethod2(MethodDebugLevel, $"From: {sourceReference.ToString} to before: {copyToBeforeSequence.ToString}")

        'sanity checking
        If sourceReference = 0 Then
            ___BRDebug.ExitMethod2(MethodDebugLevel, $"No Source LogItem Reference")
            Return False
        End If

        ' A base of zero or less is taken as no target position.
        If copyToBeforeSequence.SequenceBase <= 0 Then
            ___BRDebug.ExitMethod2(MethodDebugLevel, $"No copyToBefore Sequence")
            Return False
        End If

        'read the item to insert
        Dim sourceLogItem As LogItem = ReadItem(sourceReference, LogItem.AdditionalInfoEnum.Full)

        If sourceLogItem Is Nothing Then
            ___BRDebug.ExitMethod2(MethodDebugLevel, $"Source LogItem could not be found")
            Return False
        End If

        'find out what the new sequence would be of inserting before the selected Sequence
        Dim insertSequence As LogItemSequence = GetInsertSequenceBefore(copyToBeforeSequence, allowEmptyHourCreation, silentMode)

        'write the item to the database
        Try
            Using cmnDb As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Using cmdInsert As SqlCommand = GetInsertCommand(cmnDb, Nothing)
                    'create a deep copy
                    Dim sourceLogItemCopy As LogItem = sourceLogItem.DeepCopy
                    'set some overridden values
                    With sourceLogItemCopy
                        ' Reference 0 makes the insert create a new row. The database's new
                        ' reference is assigned back after the insert.
                        .Reference = 0
                        .SequenceBase = insertSequence.SequenceBase
                        .SequenceIndex = insertSequence.SequenceIndex
                        .LastModifiedDateTime = Date.UtcNow
                        .CreatedDateTime = Date.UtcNow

                        'adjust the referenceDateUtc to the new sequence
                        Dim targetReferenceUtc As Date = .ReferenceDateTimeUtc
                        ' Only the hour is moved to the new base's hour; the day, minutes and
                        ' seconds of the source are kept. For example, a source at 14:25:10 going
                        ' to a base whose hour is 9 has 14 hours subtracted (00:25:10) and then 9
                        ' added, giving 09:25:10 on the same day.
                        targetReferenceUtc = targetReferenceUtc.AddHours(targetReferenceUtc.Hour * -1)
                        targetReferenceUtc = targetReferenceUtc.AddHours(.SequenceBaseDateTimeUtc.Hour)
                        .ReferenceDateTimeUtc = targetReferenceUtc
                    End With

                    SetValuesIntoLogCommand(sourceLogItemCopy, cmdInsert, False)

                    Try
                        ' The insert returns the new log reference as a scalar, and 0 is treated
                        ' as a failed insert.
                        Dim newLogItemReference As Object = DatabaseFn.ExecuteScalarRetry(cmdInsert, 5, 10)

                        If newLogItemReference = 0 Then
                            'no idea
                            ___BRDebug.ReportError($"copying the log item '{sourceLogItem.ToString}' into the log", Nothing, False)
                            ___BRDebug.ExitMethod2(MethodDebugLevel, $"Failed to update any records")

                            Return False
                        Else
                            'returned the LogReference - add it
                            sourceLogItemCopy.Reference = CInt(newLogItemReference)

                            'write the notes
                            sourceLogItemCopy.RejectedItems = Nothing 'don't update those
                            ' Notes are written on the same connection with no transaction, after
                            ' the log row already exists. A failure here does not remove the
                            ' inserted row.
                            WriteItemNotes(sourceLogItemCopy, cmnDb, Nothing, silentMode)

                            'update the LastPlayDate for the inserted item and for the target item and for any other modified items, and write to Audit
                            ItemEditedUpdateTimes(insertSequence, sourceLogItemCopy.ItemType, False, True, silentMode)

                            ' The event carries the source item's reference and the insert
                            ' position, not the new copy's reference.
                            RaiseEvent ItemChangedEvent(Me, sourceLogItem.Reference, ILog.ItemChangeTypeEnum.Copied, insertSequence)

                            ___BRDebug.ExitMethod2(MethodDebugLevel, $"Success")

                            Return True
                        End If
                    Catch ex As SqlException
                        ___BRDebug.ReportError($"copying the Log Item '{sourceLogItem.ToString}' in the SQL database", ex, silentMode)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, $"Failed SQL Exception")

                        Return False
                    Catch ex As Exception
                        ___BRDebug.ReportError($"copying the Log Item '{sourceLogItem.ToString}' in the database", ex, silentMode)

                        ___BRDebug.ExitMethod2(MethodDebugLevel, $"Failed Exception")

                        Return False
                    Finally
                        ' Closes the connection on every exit from the insert block, including the
                        ' early Returns.
                        cmnDb.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' This handler covers failures from opening the connection and building the insert
            ' command. sourceLogItem is known to be set here because a missing item returned
            ' earlier.
            ___BRDebug.ReportError($"opening a connection to the database to copy the Log Item '{sourceLogItem.ToString}'", ex, silentMode)

            ___BRDebug.ExitMethod2(MethodDebugLevel, $"Failed to open connection")

            Return False
        End Try
    End Function

#End Region


End Class
