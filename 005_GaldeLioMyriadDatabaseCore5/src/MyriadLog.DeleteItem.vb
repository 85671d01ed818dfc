' Deletes a single log entry, either permanently or by marking it soft-deleted, inside one SQL
' transaction. The entry is read first, then checked for locks and type rules, and for Voice Links
' the linked recording may be deleted from the media store. For a Voice Link, segue data is also
' stripped from the nearest eligible item before it and after it. After the commit, advert
' deletions raise a notification and a history entry, and permanent deletions may be written to
' user history. Finally, the update-time recalculation runs and ItemChangedEvent is raised. Soft
' deletes hold _WritingItemStatusSemaphoreSlim across the status write and the commit.
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5.EventItem
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadLog
    Implements ILog

    ''' <summary>
    ''' Returns True only on the single success path at the end, and every refusal or failure
    ''' returns False. In silent mode no message boxes are shown, except the one in the
    ''' previous-item lookup catch, which has its own check. In that mode the caller's
    ''' deleteVoiceLinkMediaItem value decides whether the recording goes. Once the commit has
    ''' happened, a later error in history or notification work is reported, but the method still
    ''' returns True.
    ''' </summary>
    Public Async Function DeleteItemAsync(reference As Integer, softDelete As Boolean, deleteVoiceLinkMediaItem As Boolean, silentMode As Boolean) As Task(Of Boolean) Implements ILog.DeleteItemAsync
        EnterMethod2(DebugMode.Normal, $"Reference={reference.ToString},SoftDelete={softDelete.ToString},DeleteVoiceLink={deleteVoiceLinkMediaItem.ToString}")

        ' A zero reference is rejected before any connection is opened, so no error is reported
        ' and no event is raised.
        If reference.Equals(0) Then
            ExitMethod2(DebugMode.Normal, "Log Reference was 0")

            Return False
        End If

        ' These locals are filled from the item's row and are read again after the Using block has
        ' closed the connection, by ItemEditedUpdateTimes and by the history calls. That is why
        ' they are declared outside the Try.
        Dim soundZoneSpaceTimeBase As Integer
        Dim soundZoneSpaceTimeIndex As Integer
        Dim logItemType As MyriadItemTypes
        Dim logItemStatus As LogItemStatusEnum
        Dim logItemFlags As LogItemFlagsEnum
        Dim playingLocation As Integer
        Dim playingState As LogItemPlayingStateEnum
        Dim itemTitle As String
        Dim estimatedStartDate As DateTime
        Dim referenceDateUtc As DateTime
        Dim mediaId As Integer
        Try
            ' The Using disposes the connection on every exit path, including the many early
            ' Returns below. Any exception escaping this block is caught by the outer Catch and
            ' reported as a connection failure.
            Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(True)
                Dim reader As SqlDataReader
                Try
                    ' Only the columns named in the list are fetched. Each SafeItem call below
                    ' reads a column by name, so a column added there must also be added to this
                    ' list.
                    reader = Me.GetItemSqlReader(reference, connection,
                                                 "SequenceBase,SequenceIndex,ItemType,ItemFlags,ItemStatus,ItemTitle,EstimatedStartDateUtc,ReferenceDateUtc,PlayingLocation,PlayingState,MediaId", silentMode)

                    ' A Nothing reader means GetItemSqlReader could not run the query, and it has
                    ' already reported why.
                    If reader Is Nothing Then
                        'Error getting SQL Reader will be reported by GetItemSqlReader
                        ExitMethod2(DebugMode.Normal, "Log Item Not found")

                        Return False
                    End If

                    ' Only the first row is used. If there is no row, the reference no longer
                    ' exists and the method returns False without changing anything.
                    If reader.Read Then
                        soundZoneSpaceTimeBase = DatabaseFn.SafeItem(Of Integer)(reader, "SequenceBase", 0)
                        soundZoneSpaceTimeIndex = DatabaseFn.SafeItem(Of Integer)(reader, "SequenceIndex", 0)
                        logItemType = DatabaseFn.SafeItem(Of MyriadItemTypes)(reader, "ItemType", 0)
                        logItemStatus = DatabaseFn.SafeItem(Of LogItemStatusEnum)(reader, "ItemStatus", LogItemStatusEnum.Empty)
                        logItemFlags = DatabaseFn.SafeItem(Of LogItemFlagsEnum)(reader, "ItemFlags", 0)
                        playingLocation = DatabaseFn.SafeItem(Of Integer)(reader, "PlayingLocation", 0)
                        playingState = DatabaseFn.SafeItem(Of LogItemPlayingStateEnum)(reader, "playingState", LogItemPlayingStateEnum.None)
                        itemTitle = DatabaseFn.SafeItem(reader, "ItemTitle", "")
                        ' Date.MinValue marks a missing estimated start. The history and
                        ' notification code later falls back to ReferenceDateUtc whenever this
                        ' value is still MinValue.
                        estimatedStartDate = DatabaseFn.SafeItem(Of Date)(reader, "EstimatedStartDateUtc", Date.MinValue)
                        referenceDateUtc = DatabaseFn.SafeItem(Of Date)(reader, "ReferenceDateUtc", Date.MinValue)
                        mediaId = DatabaseFn.SafeItem(Of Integer)(reader, "MediaId", 0)

                        If DebugEnabled Then
                            Append($"ReadItemFields: LogItemType={logItemType.ToString},LogItemFlags={logItemFlags.ToString},PlayingLocation={playingLocation.ToString},playingState={playingState.ToString},mediaID={mediaId}", DebugMode.Normal, DebugIndent.None)
                        End If
                    Else
                        'Error on SQL Reader
                        reader.Close()

                        ExitMethod2(DebugMode.Normal, "Reader was empty")

                        Return False
                    End If

                    ' The reader is closed before the transaction is started on the same
                    ' connection further down.
                    reader.Close()
                Catch ex As Exception
                    ' Any failure while reading the row ends the method here, before any lock
                    ' check or write.
                    ReportError("reading an item from the Log prior to deleting it", ex, silentMode)
                    ExitMethod2(DebugMode.Normal, "")

                    Return False
                End Try

                ' A locked item is left untouched. IsItemLocked decides this from the flags and
                ' the playing location and state read above.
                If IsItemLocked(logItemFlags, playingLocation, playingState, False, silentMode) Then
                    ExitMethod2(DebugMode.Normal, "Item Locked")

                    Return False
                End If

                ' Only HourStart and VoiceLink have special handling here. Every other item type
                ' falls through to the transaction with no checks or prompts.
                Select Case logItemType
                    ' Hour Starts can never be removed, whether soft or permanent, and in silent
                    ' mode the refusal is only logged.
                    Case MyriadItemTypes.HourStart
                        If Not silentMode Then MessageBox.Show("You cannot remove Hour Starts from the log", "Delete Log Item",
                                                               MessageBoxButton.OK,
                                                               MessageBoxImage.Exclamation)
                        ExitMethod2(DebugMode.Normal, "Cannot remove Hour Start/End")

                        Return False

                    Case MyriadItemTypes.VoiceLink
                        ' Voice Links can only be removed permanently. A soft-delete request is
                        ' refused before the recording is touched.
                        If softDelete Then
                            If Not silentMode Then MessageBox.Show("You cannot soft-delete Voice Links", "Delete Log Item",
                                                                   MessageBoxButton.OK,
                                                                   MessageBoxImage.Exclamation)
                            ExitMethod2(DebugMode.Normal, "Cannot soft delete Voice Links")

                            Return False
                        End If

                        ' A mediaId of zero or less means there is no recording to consider, so
                        ' deleteVoiceLinkMediaItem is ignored and only the log entry is removed.
                        If mediaId > 0 Then
                            'See if there is a recording associated with this item
                            Dim mediaItem As MediaItem = _MyriadDatabase.Media.ReadItem(mediaId, silentMode)

                            ' When silent, or when the media item could not be read, the caller's
                            ' deleteVoiceLinkMediaItem value is kept as passed.
                            If mediaItem IsNot Nothing AndAlso Not silentMode Then
                                ' In interactive mode only a media item whose own type is
                                ' VoiceLink may be deleted. For any other media type, the Case
                                ' Else clears the flag so the shared recording is kept.
                                Select Case mediaItem.ItemType
                                    Case MediaItemTypes.VoiceLink
                                        'Ask the user whether to delete the recording
                                        deleteVoiceLinkMediaItem = False
                                        ' Cancel is the default button and is returned when the
                                        ' dialog is dismissed. Dismissing aborts the whole
                                        ' deletion, while No keeps the recording and still deletes
                                        ' the log entry.
                                        Select Case MessageBox.Show($"Do you want to delete the Voice Link recording in : {mediaId} from the MediaWall?", "Delete Item",
                                                                MessageBoxButton.YesNoCancel,
                                                                MessageBoxImage.Question,
                                                                MessageBoxResult.Cancel)
                                            Case MessageBoxResult.No
                                                'Don't delete the recording

                                            Case MessageBoxResult.Yes
                                                deleteVoiceLinkMediaItem = True

                                            Case MessageBoxResult.Cancel
                                                ExitMethod2(DebugMode.Normal, "User cancelled deletion of Voice Link Media item")

                                                Return False
                                        End Select

                                    Case Else
                                        deleteVoiceLinkMediaItem = False

                                End Select
                            End If

                            If deleteVoiceLinkMediaItem Then
                                ' The flags are combined bitwise. For example, a user who can
                                ' record Voice Links, running in silent mode, gets BypassSecurity
                                ' Or SilentMode.
                                Dim deleteFlags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.None

                                If _MyriadDatabase.CurrentUser?.MyriadPermissions?.Log IsNot Nothing Then
                                    If _MyriadDatabase.CurrentUser.MyriadPermissions.Log.CanRecordVoiceLinks Then deleteFlags = deleteFlags Or MyriadMedia.WriteMediaItemFlags.BypassSecurity
                                End If

                                If silentMode Then deleteFlags = deleteFlags Or MyriadMedia.WriteMediaItemFlags.SilentMode
                                ' The recording is deleted before the transaction begins, so a
                                ' later rollback of the log changes does not bring it back.
                                If Not Await _MyriadDatabase.Media.DeleteItemAsync(mediaId, Nothing, deleteFlags) Then
                                    ' When silent, a failed recording delete aborts the whole
                                    ' operation. Interactively, the user may choose to remove the
                                    ' log entry anyway, and No (the default) aborts.
                                    If silentMode Then
                                        ExitMethod2(DebugMode.Normal, "Failed to delete Voice Link Media")

                                        Return False
                                    End If

                                    If MessageBox.Show("Do you still want the link deleted?", "Delete Item",
                                                            MessageBoxButton.YesNo,
                                                            MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then

                                        ExitMethod2(DebugMode.Normal, "User cancelled after failed to delete Voice Link Media")

                                        Return False
                                    End If
                                End If
                            End If
                        End If
                End Select

                ' From here on, every command on this connection must be given this transaction.
                ' It is committed, or rolled back on each failure path, before the method returns.
                Append("Begin Transaction", DebugMode.Normal, DebugIndent.None)
                ' The isolation level chosen here stays on the connection after commit, which is
                ' why it is reset once the commit succeeds.
                Dim transaction As SqlTransaction = connection.BeginTransaction(IsolationLevel.ReadUncommitted)

                ' Only deleting a Voice Link changes neighbouring items, undoing the segue
                ' settings it applied to the item before it and the item after it.
                If logItemType = MyriadItemTypes.VoiceLink Then
                    Dim previousItemVolumePoints As String
                    Dim previousMediaList As String = "[Reference],[ItemType],ExtroOffset,ItemFlags,OriginalItemFlags,VolumePoints"
                    Dim previousReader As SqlDataReader

                    Try
                        ' The reader walks earlier items in sequence order starting from the
                        ' deleted item's SequenceBase and SequenceIndex. Only the first eligible
                        ' one is changed, because the loop exits after its update.
                        previousReader = Me.GetItemSqlReader(soundZoneSpaceTimeBase, soundZoneSpaceTimeIndex,
                                                             transaction, previousMediaList, ItemReaderPositionEnum.PreviousMany, True, silentMode)
                        Dim previousItemType As MyriadItemTypes

                        While previousReader.Read
                            previousItemVolumePoints = DatabaseFn.SafeItem(previousReader, "VolumePoints", "")
                            previousItemType = DatabaseFn.SafeItem(Of MyriadItemTypes)(previousReader, "ItemType", 0)
                            Dim resetPreviousItemToInitialFlags As Boolean
                            ' The first four Case groups mark playable item types as eligible.
                            ' Markers, comments, commands, music stems, Empty and any unlisted
                            ' type are skipped, and the loop moves on to an earlier row.
                            Select Case previousItemType
                                Case MyriadItemTypes.VoiceOver,
                                     MyriadItemTypes.VoiceLink_VT, MyriadItemTypes.VoiceLink_EV,
                                     MyriadItemTypes.CartridgeVO, MyriadItemTypes.StreamVO
                                    resetPreviousItemToInitialFlags = True

                                Case MyriadItemTypes.StackedEvent, MyriadItemTypes.Song, MyriadItemTypes.Advert,
                                     MyriadItemTypes.Promo, MyriadItemTypes.VoiceLink, MyriadItemTypes.FadeOutOfMusic
                                    resetPreviousItemToInitialFlags = True

                                Case MyriadItemTypes.PodcastStart, MyriadItemTypes.PodcastEnd, MyriadItemTypes.PodcastSegue
                                    resetPreviousItemToInitialFlags = True

                                Case MyriadItemTypes.BackAnnounce, MyriadItemTypes.JingleUndergram
                                    resetPreviousItemToInitialFlags = True

                                Case MyriadItemTypes.HourStart, MyriadItemTypes.HourEnd,
                                     MyriadItemTypes.Comment, MyriadItemTypes.Command, MyriadItemTypes.MusicStems
                                    resetPreviousItemToInitialFlags = False

                                Case MyriadItemTypes.Empty
                                    resetPreviousItemToInitialFlags = False

                                Case Else
                                    resetPreviousItemToInitialFlags = False

                            End Select

                            If resetPreviousItemToInitialFlags Then
                                Dim previousItemUseFlags As MyriadItemTypes = MyriadItemTypes.Empty

                                Try
                                    ' This looks up the type of the item directly before the
                                    ' deleted one in the same SequenceBase, not the type of the
                                    ' reader's current row. If that item is itself a Voice Link,
                                    ' the saved flags are left in place.
                                    Using command As New SqlCommand($"SELECT TOP 1 ItemType FROM [{_TableName}] WHERE SequenceBase=@SequenceBase AND SequenceIndex<@SequenceIndex ORDER BY SequenceBase DESC,SequenceIndex DESC;", connection,
                                                                    transaction)
                                        command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = soundZoneSpaceTimeBase
                                        command.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = soundZoneSpaceTimeIndex

                                        Dim testItemFlags As Object = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 10)
                                        ' A NULL or missing result leaves previousItemUseFlags as
                                        ' Empty, which is not VoiceLink, so the original flags are
                                        ' restored. Enum.Parse accepts the numeric text of the
                                        ' stored ItemType value.
                                        If testItemFlags IsNot Nothing AndAlso Not IsDBNull(testItemFlags) Then
                                            previousItemUseFlags = [Enum].Parse(GetType(MyriadItemTypes), CStr(testItemFlags))
                                        End If
                                    End Using
                                Catch ex As Exception
                                    ' A failed lookup is only shown to the user, and the update
                                    ' below still runs with previousItemUseFlags as Empty.
                                    If Not silentMode Then MessageBox.Show(ex.ToString)
                                End Try

                                ' The statement is built up piece by piece. Each optional SET
                                ' clause added here must be matched by the same condition when its
                                ' parameter is added, or the command would reference an undeclared
                                ' parameter.
                                Dim updatePreviousItem As String = $"UPDATE [{_TableName}] SET ExtroOffset=NULL, LastEditLocationId=@LastEditLocationId, LastModifiedDateUtc=GETUTCDATE()"

                                ' Item flags are put back from OriginalItemFlags and
                                ' OriginalItemFlags is cleared, unless the adjacent entry found
                                ' above is itself a VoiceLink or no original flags were saved.
                                ' ExtroOffset is always cleared.
                                If previousItemUseFlags <> MyriadItemTypes.VoiceLink AndAlso Not (previousReader("OriginalItemFlags") Is DBNull.Value) Then
                                    updatePreviousItem &= ",ItemFlags=@ItemFlags,OriginalItemFlags=NULL"

                                End If

                                Dim newPreviousItemVolumePoints As String = previousItemVolumePoints
                                ' This is True for any non-empty string, since SafeItem returns an
                                ' empty string for NULL.
                                If previousItemVolumePoints > "" Then
                                    'This item has volume points, not all of which come from the VO Item

                                    'Need to cancel out items that are specific to the children
                                    Dim thisLogItem As New LogItem
                                    thisLogItem.SetVolumePoints(previousItemVolumePoints)
                                    ' The VolumePoints entries whose Reference is one of these
                                    ' five values are dropped, and all other entries are kept.
                                    thisLogItem.VolumePoints.RemoveAll(
                                                Function(v) v.Reference = 91 Or
                                                            v.Reference = 92 Or
                                                            v.Reference = 95 Or
                                                            v.Reference = 96 Or
                                                            v.Reference = 99)
                                    newPreviousItemVolumePoints = thisLogItem.GetVolumePointsAsString

                                    ' VolumePoints is only rewritten when the filter actually
                                    ' removed something. An unchanged string keeps the column as
                                    ' it was.
                                    If newPreviousItemVolumePoints <> previousItemVolumePoints Then
                                        updatePreviousItem &= ",VolumePoints=@VolumePoints"
                                    End If
                                End If

                                updatePreviousItem &= " WHERE [Reference]=@Reference"

                                Using command As New SqlCommand(updatePreviousItem, connection,
                                                                transaction)
                                    ' The row to update is the eligible earlier item found by the
                                    ' reader, identified by its Reference.
                                    command.Parameters.Add("@Reference", SqlDbType.Int).Value = DatabaseFn.SafeItem(Of Integer)(previousReader, "Reference", 0)
                                    command.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                                    ' This repeats the exact test used when building the SET
                                    ' clause, so @ItemFlags is only added when the SQL expects it.
                                    ' The value is the saved OriginalItemFlags passed back in as
                                    ' the new ItemFlags.
                                    If previousItemUseFlags <> MyriadItemTypes.VoiceLink AndAlso Not (previousReader("OriginalItemFlags") Is DBNull.Value) Then
                                        'Restore original item flags
                                        command.Parameters.Add("@ItemFlags", SqlDbType.Int).Value = DatabaseFn.SafeItem(Of Integer)(previousReader, "OriginalItemFlags", 0)
                                    End If
                                    If newPreviousItemVolumePoints <> previousItemVolumePoints Then
                                        'There are some volume points to store, use AddWithValue so that it is treated as being NVarChar (ADO.Net won't treat Blank Strings as Null)
                                        command.Parameters.AddWithValue("@VolumePoints", newPreviousItemVolumePoints)
                                    End If

                                    Try
                                        ' A failed update undoes everything written in this
                                        ' transaction so far and closes the reader before
                                        ' returning.
                                        Dim rowsAffected As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 10)
                                    Catch ex As Exception
                                        ReportError("removing the segue information from the previous item in the Station Database Log", ex, silentMode)
                                        transaction.Rollback()
                                        previousReader.Close()

                                        ExitMethod2(DebugMode.Normal, "")

                                        Return False
                                    End Try

                                    ' Only one earlier item is ever changed, namely the first
                                    ' eligible row the reader returns.
                                    Exit While
                                End Using
                            End If
                        End While
                        previousReader.Close()
                    Catch ex As Exception
                        ReportError("opening a SQL Reader to read the previous item in the Station Database Log", ex, silentMode)
                        ' Errors opening or reading the previous-item reader roll back the
                        ' transaction, so nothing from this deletion is saved.
                        transaction.Rollback()

                        ExitMethod2(DebugMode.Normal, "")

                        Return False
                    End Try

                    ' ExtroOffset is not requested for the following item because only the earlier
                    ' item's ExtroOffset is cleared.
                    Dim nextMediaList As String = "[Reference],[ItemType],ItemFlags,OriginalItemFlags,VolumePoints"
                    Dim nextReader As SqlDataReader
                    Try
                        ' NextMany walks items after the deleted one in sequence order. As with
                        ' the earlier item, only the first qualifying row is updated.
                        nextReader = Me.GetItemSqlReader(soundZoneSpaceTimeBase, soundZoneSpaceTimeIndex,
                                                         transaction, nextMediaList, ItemReaderPositionEnum.NextMany, True, silentMode)

                        Dim nextItemVolumePoints As String

                        While nextReader.Read
                            nextItemVolumePoints = DatabaseFn.SafeItem(nextReader, "VolumePoints", "")

                            Dim nextItemType As MyriadItemTypes = DatabaseFn.SafeItem(Of MyriadItemTypes)(nextReader, "ItemType", 0)
                            Dim resetNextItemToInitialFlags As Boolean
                            ' The same eligibility grouping as for the previous item is used, so
                            ' any change to one list should be reflected in the other.
                            Select Case nextItemType
                                Case MyriadItemTypes.VoiceOver,
                                    MyriadItemTypes.VoiceLink_VT, MyriadItemTypes.VoiceLink_EV,
                                    MyriadItemTypes.CartridgeVO, MyriadItemTypes.StreamVO
                                    resetNextItemToInitialFlags = True

                                Case MyriadItemTypes.StackedEvent, MyriadItemTypes.Song, MyriadItemTypes.Advert,
                                        MyriadItemTypes.Promo, MyriadItemTypes.VoiceLink, MyriadItemTypes.FadeOutOfMusic
                                    resetNextItemToInitialFlags = True

                                Case MyriadItemTypes.PodcastStart, MyriadItemTypes.PodcastEnd, MyriadItemTypes.PodcastSegue
                                    resetNextItemToInitialFlags = True

                                Case MyriadItemTypes.BackAnnounce, MyriadItemTypes.JingleUndergram
                                    resetNextItemToInitialFlags = True

                                Case MyriadItemTypes.HourStart, MyriadItemTypes.HourEnd,
                                        MyriadItemTypes.Comment, MyriadItemTypes.Command, MyriadItemTypes.MusicStems
                                    resetNextItemToInitialFlags = False

                                Case MyriadItemTypes.Empty
                                    resetNextItemToInitialFlags = False

                                Case Else
                                    resetNextItemToInitialFlags = False

                            End Select

                            ' Unlike the earlier item, a following item also needs saved
                            ' OriginalItemFlags to qualify. Items without them are skipped, and
                            ' the search continues further down the log.
                            If resetNextItemToInitialFlags AndAlso Not (nextReader("OriginalItemFlags") Is DBNull.Value) Then
                                'Check if this item uses default configuration
                                Dim nextItemUseFlags As MyriadItemTypes = MyriadItemTypes.Empty
                                Try
                                    ' This looks up the type of the item directly after the
                                    ' deleted one in the same SequenceBase, ordered ascending. If
                                    ' that item is a Voice Link, its segue flags are kept.
                                    Using command As New SqlCommand($"SELECT TOP 1 ItemType FROM [{_TableName}] WHERE SequenceBase=@SequenceBase AND SequenceIndex>@SequenceIndex ORDER BY SequenceBase,SequenceIndex;", connection,
                                                                    transaction)
                                        command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = soundZoneSpaceTimeBase
                                        command.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = soundZoneSpaceTimeIndex

                                        Dim testItemFlags As Object = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 10)
                                        If testItemFlags IsNot Nothing AndAlso Not IsDBNull(testItemFlags) Then
                                            nextItemUseFlags = [Enum].Parse(GetType(MyriadItemTypes), CStr(testItemFlags))

                                        End If
                                    End Using
                                Catch ex As Exception

                                End Try

                                ' If the lookup above failed or returned nothing, its error is
                                ' swallowed and nextItemUseFlags stays Empty, so the flags are
                                ' restored.
                                Dim updateNextItem As String = $"UPDATE [{_TableName}] SET LastModifiedDateUtc=GETUTCDATE(), LastEditLocationId=@LastEditLocationId"

                                If nextItemUseFlags <> MyriadItemTypes.VoiceLink Then
                                    ' Here the restore is done inside SQL by copying the
                                    ' OriginalItemFlags column, instead of passing the value as a
                                    ' parameter as the earlier-item update does.
                                    updateNextItem &= ",ItemFlags=OriginalItemFlags,OriginalItemFlags=NULL"

                                End If

                                Dim newNextItemVolumePoints As String = nextItemVolumePoints
                                If nextItemVolumePoints > "" Then
                                    'This item has volume points, not all of which come from the VO Item
                                    Dim thisLogItem As New LogItem
                                    thisLogItem.SetVolumePoints(nextItemVolumePoints)

                                    ' A different set of five VolumePoints Reference values is
                                    ' removed from the following item than from the earlier one.
                                    thisLogItem.VolumePoints.RemoveAll(
                                            Function(v) v.Reference = 51 Or
                                                        v.Reference = 52 Or
                                                        v.Reference = 1 Or
                                                        v.Reference = 56 Or
                                                        v.Reference = 57)
                                    newNextItemVolumePoints = thisLogItem.GetVolumePointsAsString

                                    ' As before, this SET clause and the @VolumePoints parameter
                                    ' below must stay under the same condition.
                                    If newNextItemVolumePoints <> nextItemVolumePoints Then
                                        updateNextItem &= ",VolumePoints=@VolumePoints"

                                    End If
                                End If

                                updateNextItem &= " WHERE [Reference]=@Reference"

                                Using command As New SqlCommand(updateNextItem, connection,
                                                                transaction)
                                    command.Parameters.Add("@Reference", SqlDbType.Int).Value = DatabaseFn.SafeItem(Of Integer)(nextReader, "Reference", 0)
                                    command.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                                    If newNextItemVolumePoints <> nextItemVolumePoints Then
                                        'There are some volume points to store, use AddWithValue so that it is treated as being NVarChar (ADO.Net won't treat Blank Strings as Null)
                                        command.Parameters.AddWithValue("@VolumePoints", newNextItemVolumePoints)
                                    End If

                                    Try
                                        ' A failed update rolls back the whole deletion and closes
                                        ' the reader before returning.
                                        Dim rowsAffected As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 10)
                                    Catch ex As Exception
                                        ReportError("removing the segue information from the next item in the Station Database Log", ex, silentMode)
                                        transaction.Rollback()
                                        nextReader.Close()

                                        ExitMethod2(DebugMode.Normal, "")

                                        Return False
                                    End Try

                                    ' At most one following item is changed.
                                    Exit While
                                End Using
                            End If
                        End While
                        nextReader.Close()
                    Catch ex As Exception
                        ReportError("opening a SQL Reader to read the next item in the Station Database Log", ex, silentMode)
                        transaction.Rollback()

                        ExitMethod2(DebugMode.Normal, "")

                        Return False
                    End Try
                End If

                ' This tracks whether the semaphore is held so that the Finally block below
                ' releases it exactly when it was taken. It is only set on the soft-delete path.
                Dim logWriteItemSemaphoreObtained = False
                If Not softDelete Then
                    Append("Delete the log item itself", DebugMode.Normal, DebugIndent.None)

                    ' The permanent delete runs inside the same transaction, so a failure here
                    ' also discards the neighbour updates made above.
                    If Not PrvDeleteItem(reference, connection, transaction, silentMode) Then
                        'Rollback the transaction & get out, the error will have been reported by the previous method
                        transaction.Rollback()

                        ExitMethod2(DebugMode.Normal, "")

                        Return False
                    End If
                Else
                    'Need to make sure that no other log actions can write to the Item while main ItemStatus is updated
                    logWriteItemSemaphoreObtained = Await _WritingItemStatusSemaphoreSlim.WaitAsync(3000)

                    ' WaitAsync gives up after three seconds and returns False. In that case the
                    ' transaction is rolled back and nothing is saved.
                    If Not logWriteItemSemaphoreObtained Then
                        'Error semaphore could not be obtained within the required time
                        ReportError("requesting permissions to soft delete the item from the Station Database Log", "Semaphore could not be requested", silentMode)

                        transaction.Rollback()

                        ExitMethod2(DebugMode.Normal, "")

                        Return False
                    End If

                    logWriteItemSemaphoreObtained = True

                    'Now, Soft Delete the item that we actually wanted to Soft Delete
                    Dim updateCommand As String = $"UPDATE [{_TableName}] SET Itemstatus=@ItemStatus,LastModifiedDateUtc=GETUTCDATE(), LastMajorEditAction=@LastMajorEditAction, LastEditLocationId=@LastEditLocationId WHERE [Reference]=@Reference"
                    Using command As New SqlCommand(updateCommand, connection, transaction)
                        command.Parameters.Add("@Reference", SqlDbType.Int).Value = reference
                        ' The SoftDeleted bit is added with Or, so status bits already set are
                        ' kept. For example, an item that was Bad becomes Bad Or SoftDeleted, and
                        ' the row stays in the table.
                        command.Parameters.Add("@ItemStatus", SqlDbType.Int).Value = logItemStatus Or LogItemStatusEnum.SoftDeleted
                        command.Parameters.Add("@LastMajorEditAction", SqlDbType.Int).Value = LogItem.LastMajorEditActionEnum.SoftDeleted
                        command.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                        Try
                            Dim affectedRows As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 10)
                        Catch ex As Exception
                            'Error
                            ReportError("'soft deleting' the information in the Station Database Log", ex, silentMode)

                            transaction.Rollback()
                            ' This path returns before the Try whose Finally releases the
                            ' semaphore, so it has to release the semaphore itself.
                            _WritingItemStatusSemaphoreSlim.Release()

                            ExitMethod2(DebugMode.Normal, "")

                            Return False
                        End Try
                    End Using
                End If

                ' This distinguishes a failed commit, which is rolled back and returns False, from
                ' a failure in the history or notification work after the commit, which only
                ' reports the error.
                Dim transactionCommitted As Boolean = False
                Try
                    Append("Committing Transaction", DebugMode.Normal, DebugIndent.None)
                    transaction.Commit()
                    transactionCommitted = True
                    ' This sets the connection back from the ReadUncommitted level used by the
                    ' transaction.
                    DatabaseFn.ResetIsolationLevel(connection)

                    ' Only advert deletions, soft or permanent, send a notification and are logged
                    ' to the History table.
                    If logItemType = MyriadItemTypes.Advert Then
                        'Log it in the History Table
                        Dim standardLogText As String = itemTitle
                        ' For example, an advert titled "Spot" whose status has the Bad bit set is
                        ' logged as "Spot Unscheduled break".
                        If (logItemStatus And LogItemStatusEnum.Bad) <> 0 Then
                            standardLogText &= " Unscheduled break"
                        End If

                        Dim currentDatabase As MyriadDatabase = CType(Me.MyriadDatabase, MyriadDatabase)

                        ' The parameters fall back when data is missing: the station ID if there
                        ' is no StationInfo, "(Unknown)" if there is no current user, and
                        ' ReferenceDateUtc if no estimated start was read. The date is shown in
                        ' local time.
                        Dim notificationParams As NotificationParams = Notifications.Manager.GetNotificationParams(NotificationTypeEnum.DatabaseLogAdvertsDeleted,
                                                                                                                   If(StationInfo Is Nothing, StationId, StationInfo.StationName),
                                                                                                If(currentDatabase.CurrentUser Is Nothing, "(Unknown)", currentDatabase.CurrentUser.Name),
                                                                                                If(estimatedStartDate > Date.MinValue, estimatedStartDate, referenceDateUtc).ToLocalTime.ToString,
                                                                                                standardLogText.Trim, If(softDelete, "Soft deleted", "Permanently removed"))
                        ' The notification is only triggered when StationInfo is present, and it
                        ' is addressed to the family settings station.
                        If StationInfo IsNot Nothing Then currentDatabase.NotificationManager.TriggerNotificationAsync(NotificationTypeEnum.LogEditingAdvertDeleted, StationInfo.FamilySettingsStationId, notificationParams)
                        currentDatabase = Nothing

                        LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsRemoved,
                                               If(estimatedStartDate > Date.MinValue, estimatedStartDate, referenceDateUtc), Date.MinValue,
                                               standardLogText.Trim & " " & If(softDelete, "Soft deleted", "Permanently removed"),
                                               DirectoryEventStatusEnum.Completed)
                    End If

                    ' Permanent deletions of any item type are written to user history only when
                    ' the security setting asks for it. The entry text is the title followed by
                    ' the media ID in brackets.
                    If Not softDelete AndAlso MyriadDatabase.DatabaseSettings.Security.LogRemoveLogItemInUserHistory Then
                        LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogItemDeleted,
                                               If(estimatedStartDate > Date.MinValue, estimatedStartDate, referenceDateUtc), Date.MinValue,
                                               $"{If(itemTitle, "")} ({mediaId})",
                                               DirectoryEventStatusEnum.Completed)
                    End If
                Catch ex As Exception
                    ReportError("committing changes to the Station Database Log", ex, silentMode)
                    ' Once the commit has succeeded, the error is only reported, and execution
                    ' continues to the update-time and event steps as a success.
                    If Not transactionCommitted Then
                        transaction.Rollback()

                        ExitMethod2(DebugMode.Normal, "")

                        Return False
                    End If
                Finally
                    ' The Finally runs on every exit from this Try, including the early Return
                    ' above, so a semaphore taken for a soft delete is always released here.
                    If logWriteItemSemaphoreObtained Then _WritingItemStatusSemaphoreSlim.Release()
                End Try
            End Using
        Catch ex As Exception
            ' Errors not handled by the inner blocks end up here, such as failing to open the
            ' connection, the lock check, or media deletion throwing. They are reported with the
            ' reference and return False.
            ReportError($"opening a connection to the database to delete the Log Item ({reference})", ex, silentMode)

            Return False
        End Try

        ' This runs only after a successful commit and after the connection has been closed. It
        ' uses the position and type read at the start, because the row itself may no longer
        ' exist.
        ItemEditedUpdateTimes(soundZoneSpaceTimeBase, soundZoneSpaceTimeIndex, logItemType, silentMode)

        Append("Raising ItemChangedEvent", DebugMode.Normal, DebugIndent.None)
        ' Listeners receive SoftDeleted or Deleted to match the requested mode, along with the
        ' reference of the removed item.
        RaiseEvent ItemChangedEvent(Me, reference, IIf(softDelete, ILog.ItemChangeTypeEnum.SoftDeleted, ILog.ItemChangeTypeEnum.Deleted), Nothing)

        ExitMethod2(DebugMode.Normal, "Success")
        Return True

    End Function

End Class
