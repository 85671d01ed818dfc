Imports System.Data.SqlClient
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadLog
    Implements ILog

#Region "Figure out Utc From Sequence Base"


    ''' <summary>
    ''' Restores a 'soft deleted' item in the Station Database Log
    ''' </summary>
    ''' <param name="reference">The reference of the log item to restore</param>
    ''' <param name="silentMode">If set, this method will not report errors directly to the user</param>
    ''' <returns>True on success, false on failure</returns>
    Public Async Function RestoreItemAsync(reference As Integer, silentMode As Boolean) As Task(Of Boolean) Implements ILog.RestoreItemAsync
        'Is the reference valid?
        _D($"reference={reference.ToString}")
        ' Only 0 is rejected here. Any other value goes on to the lookup.
        If reference.Equals(0) Then
            _DM($"Log Reference was 0")
            Return False
        End If

        'this is where we will hold the information about the item that we need
        Dim seqBase As Integer, seqIndex As Integer, itemType As MyriadItemTypes
        Dim itemStatus As LogItemStatusEnum
        Try
            'get a connection to the log table database
            Using cn = Await _MyriadDatabase.GetNewDbConnectionAsync(True)
                Dim playingState As LogItemPlayingStateEnum
                Dim itemFlags As LogItemFlagsEnum, playingLocation As Integer
                Dim mediaID As Integer
                Try
                    'set up the reader
                    Dim Reader As SqlDataReader
                    Reader = GetItemSqlReader(reference, cn, "SequenceBase,SequenceIndex,ItemType,ItemFlags,ItemStatus,PlayingLocation,playingState,MediaId", silentMode)
                    ' Nothing here means the item could not be read. The reason is handled inside
                    ' GetItemSqlReader.
                    If Reader Is Nothing Then
                        _DM($"Log Item not found")
                        Return False
                    End If

                    ' Only the first returned row is used.
                    If Reader.Read Then
                        'grab the information about the item
                        seqBase = DatabaseFn.SafeItem(Of Integer)(Reader, "SequenceBase", 0)
                        seqIndex = DatabaseFn.SafeItem(Of Integer)(Reader, "SequenceIndex", 0)
                        ' Nothing for an enum type yields its zero value when the column is
                        ' missing.
                        itemType = DatabaseFn.SafeItem(Of MyriadItemTypes)(Reader, "ItemType", Nothing)
                        itemStatus = DatabaseFn.SafeItem(Of LogItemStatusEnum)(Reader, "ItemStatus", LogItemStatusEnum.Empty)
                        itemFlags = DatabaseFn.SafeItem(Of LogItemFlagsEnum)(Reader, "ItemFlags", Nothing)
                        playingLocation = DatabaseFn.SafeItem(Of Integer)(Reader, "PlayingLocation", 0)
                        playingState = DatabaseFn.SafeItem(Of LogItemPlayingStateEnum)(Reader, "PlayingState", LogItemPlayingStateEnum.None)
                        mediaID = DatabaseFn.SafeItem(Of Integer)(Reader, "MediaId", 0)
                        _D($"ReadItemFields: LogItemType={itemType.ToString},LogItemFlags={itemFlags.ToString},PlayingLocation={playingLocation.ToString},playingState={playingState.ToString},mediaID={mediaID}")
                    Else
                        Reader.Close()
                        _DM($"Reader was empty")
                        Return False
                    End If
                    ' The reader is closed before the UPDATE runs on this same connection. Without
                    ' MARS, a SqlConnection cannot run another command while a reader is open.
                    Reader.Close()
                Catch ex As Exception
                    _ReportError($"reading an item from the Log prior to restoring it", ex, silentMode)
                    _DM($"")
                    Return False
                End Try

                'Make sure it is not locked
                If IsItemLocked(itemFlags, playingLocation, playingState, False, silentMode) Then
                    _DM($"Item Locked")
                    Return False
                End If

                'only remove the soft deleted flag from the database if it is set
                If (itemStatus And LogItemStatusEnum.SoftDeleted) = 0 Then
                    'if the soft delete flag was NOT set, then we don't have to do anything, it is there as we wanted.
                    _DM($"Raising ItemChangedEvent")
                    ' Listeners get Restored even though nothing was written, because the item is
                    ' already live.
                    RaiseEvent ItemChangedEvent(Me, reference, ILog.ItemChangeTypeEnum.Restored, Nothing)
                    _DM($"Item was not Soft Deleted, no work to do")
                    Return True
                End If

                'so, it's marked for deletion in the log table but we haven't yet hard deleted it.
                'so, we just need to:
                'remove the SoftDeleted bit from itemstatus
                Dim semaphoreTaken As Boolean = False
                Try
                    Try
                        ' Waits at most 3000 ms for the ItemStatus write lock so that status
                        ' writes made through this instance do not overlap. On timeout the method
                        ' returns False and the row is left soft deleted.
                        semaphoreTaken = Await _WritingItemStatusSemaphoreSlim.WaitAsync(3000)
                        If Not semaphoreTaken Then
                            _ReportError($"requesting permissions to restore the item to the Station Database Log", "Semaphore could not be requested", silentMode)
                            _DM($"")
                            Return False
                        End If

                        'update the log table
                        Dim ss = "UPDATE [" & _TableName & "] SET Itemstatus=@ItemStatus, LastEditLocationId=@LastEditLocationId, LastMajorEditAction=@LastMajorEditAction,LastModifiedDateUtc=GETUTCDATE() WHERE [Reference]=@reference"

                        'create the command
                        Using cm As New SqlCommand(ss, cn)
                            cm.Parameters.Add("@reference", SqlDbType.Int).Value = reference
                            ' Only the SoftDeleted bit is cleared. Every other status bit read
                            ' above is written back unchanged, so a status of SoftDeleted plus one
                            ' other bit becomes just that other bit.
                            cm.Parameters.Add("@ItemStatus", SqlDbType.Int).Value = itemStatus And (Not LogItemStatusEnum.SoftDeleted)
                            cm.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                            cm.Parameters.Add("@LastMajorEditAction", SqlDbType.Int).Value = LogItem.LastMajorEditActionEnum.Restored

                            Try
                                Await DatabaseFn.ExecuteNonQueryRetryAsync(cm, 5, 10)
                            Catch ex As Exception
                                _ReportError($"'restoring' the information in the Station Database Log", ex, silentMode)
                                _DM($"")
                                Return False
                            End Try
                        End Using
                    Catch ex As Exception

                    End Try
                Finally
                    ' Release only if the wait succeeded. The Finally also runs on each early
                    ' Return inside the Try, so the lock is never left held.
                    If semaphoreTaken Then
                        _WritingItemStatusSemaphoreSlim.Release()
                    End If
                End Try
            End Using
        Catch ex As Exception
            ' Connection errors are reported even when silentMode is set.
            _ReportError($"opening a connection to the database to restore the Log Item ({reference})", ex, False)
            Return False
        End Try

        'Update our times
        ItemEditedUpdateTimes(seqBase, seqIndex, itemType, silentMode)
        'raise our event
        _DM($"Raising ItemChangedEvent")
        ' Reached only after a successful write. The times update runs after the connection has
        ' been disposed.
        RaiseEvent ItemChangedEvent(Me, reference, ILog.ItemChangeTypeEnum.Restored, Nothing)
        _DE($"Success")
        Return True
    End Function

    ''' <summary>
    ''' Clears all edit flags in the Hour. This excludes IsIgnored.
    ''' </summary>
    ''' <param name="sequenceBase">The sequence base of the Hour to clear the flags in</param>
    ''' <param name="silentMode">If set, errors will not be reported directly to the user</param>
    Public Async Function ClearHourEditFlagsAsync(sequenceBase As Integer, flagsToClear As LogItemFlagsEnum, silentMode As Boolean) As Task(Of Boolean)
        ' Zero and negative sequence bases are rejected before any connection is opened.
        If sequenceBase <= 0 Then
            _DM(10, "No SequenceBase supplied")
            Return False
        End If

        Try
            '//get the connection
            _DM(10, "Get new DB Connection")
            Using cn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                ' Passing Nothing runs the update outside any transaction on a connection that is
                ' used only for this call.
                Dim r = Await ClearHourEditFlagsAsync(sequenceBase, flagsToClear, cn, Nothing, silentMode)
                _DM(10, $"result: {r}")
                Return r
            End Using
        Catch ex As Exception
            ' The sequence base is turned into local time only for the error text.
            _ReportError($"opening a connection to the database to clear the hour flags '{LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).ToLocalTime.ToString("g")}'", ex, silentMode)
            _DM(10, "failed")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears all edit flags in the Hour. This excludes IsIgnored.
    ''' </summary>
    ''' <param name="sequenceBase">The sequence base of the hour flags to clear</param>
    ''' <param name="cn">The database connection to use</param>
    ''' <param name="tn">The database transaction to use if one is in progress. Should be null if one isn't needed/wanted.</param>
    Public Async Function ClearHourEditFlagsAsync(sequenceBase As Integer, flagsToClear As LogItemFlagsEnum, cn As SqlConnection, tn As SqlTransaction, silentMode As Boolean) As Task(Of Boolean)
        If sequenceBase <= 0 Then
            _DM(10, "No SequenceBase supplied")
            Return False
        End If
        If cn Is Nothing Then
            _DM(10, "no connection supplied")
            Return False
        End If
        Try

            'create our SQL to update the item 
            Dim ss As String = ""

            'update all impacted
            ss = "UPDATE [" & _TableName & "] SET ItemFlags=ItemFlags &~@FlagsToClear, LastEditLocationId=@LastEditLocationId,LastModifiedDateUtc=GETUTCDATE()"
            ' Only the hour's header row, SequenceIndex 0, is changed. The SQL "ItemFlags &
            ' ~@FlagsToClear" clears just the given bits and keeps the rest. With flagsToClear = 0
            ' the flags stay the same, but the edit location and modified time are still stamped.
            ss += " WHERE SequenceBase=@SequenceBase AND SequenceIndex=0"
            ' tn may be Nothing. When a transaction is supplied, it must belong to cn for ADO.NET
            ' to run the command.
            Using cm As New SqlCommand(ss, cn, tn)
                cm.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                cm.Parameters.Add("@FlagsToClear", SqlDbType.Int).Value = flagsToClear
                cm.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                Dim nAffected = Await DatabaseFn.ExecuteNonQueryRetryAsync(cm, 5, 10)
            End Using
            _DM()
            ' True is returned whether or not any header row matched the sequence base.
            Return True

        Catch ex As Exception
            _ReportError($"updating the hour flags for '{LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).ToLocalTime.ToString("g")}'", ex, silentMode)
            _DM(10, "failed")
            Return False
        End Try
    End Function
#End Region

End Class
