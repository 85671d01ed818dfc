' Adds one new hour of log items to the Log table inside a single SQL transaction. Each item gets
' a sequence base derived from the hour and a spaced sequence index. Its rejected items and notes
' are then written against the identity the insert returns. AddHourInternal drives the flow: it
' fills one insert command from GetInsertCommand per item and calls WriteItemTestedRejectedItems
' and WriteItemNotes on the same connection and transaction, so any failure rolls back the whole
' hour. After commit it can recompute start times, and it raises HoursChangedEvent.
' GetUpdateCommand builds the matching parameterized UPDATE, keyed on Reference, with either a
' full or a reduced column set.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Log
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Data.SqlClient

Partial Public Class MyriadLog
    Implements System.ComponentModel.INotifyPropertyChanged, ILog

    ''' <summary>
    ''' Returns True only when every item was inserted and committed. It returns False, without
    ''' raising HoursChangedEvent, on bad arguments, an hour that already exists, a list without a
    ''' leading HourStart, or any database error. updateTiming controls whether start times are
    ''' recalculated after commit, and silentMode is passed to every error report.
    ''' </summary>
    Private Function AddHourInternal(hourDateTimeUtc As Date, logItems As LogItems, updateTiming As Boolean, silentMode As Boolean) As Boolean
        ' For a Date, Nothing means Date.MinValue, so an unset date is rejected here.
        If hourDateTimeUtc = Nothing Then
            Return False
        End If
        If logItems Is Nothing Then
            Return False
        End If

        Const DebugThis As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(DebugThis, $"Add {logItems.Count} items at {hourDateTimeUtc.ToLocalTime.ToString}")

        ' Drops minutes and seconds and labels the result as UTC, so 14:37:12 becomes 14:00:00.
        ' The components are taken as they are, so a caller must already pass a UTC value.
        Dim hourDateTimeStartUtc As New Date(hourDateTimeUtc.Year, hourDateTimeUtc.Month, hourDateTimeUtc.Day, hourDateTimeUtc.Hour, 0, 0, DateTimeKind.Utc)
        ' Every item in the hour shares this sequence base, and it is also the key used to detect
        ' an existing hour.
        Dim sequenceBase As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourDateTimeStartUtc)
        Dim qaeMode As DbCoreShared.QaeModeEnum
        ' A True result from ReadHourMode is treated as the hour already being in the log, and the
        ' add is refused rather than merged.
        If ReadHourMode(sequenceBase, qaeMode, silentMode) = True Then
            If silentMode = False Then ___BRDebug.ReportError($"adding the hour {hourDateTimeStartUtc.ToLocalTime} to the log because it already exists.", Nothing, silentMode)
            ___BRDebug.ExitMethod2(DebugThis, "")
            Return False
        End If

        Dim items As LogItems = logItems

        ' An empty list is refused even though it passed the Nothing check above.
        If items.Count <= 0 Then
            ___BRDebug.ExitMethod2(DebugThis, "no logitems")
            Return False
        End If
        ' The walk below sets the sequence index and reference time only from an HourStart at
        ' position 0, so the hour cannot be built without one.
        If items(0).ItemType <> MyriadMediaEngineCore5.MyriadItemTypes.HourStart Then
            ___BRDebug.ExitMethod2(DebugThis, "doesn't have an hourStart at the beginning")
            Return False
        End If
        Dim debugText As String
        Dim failCount As Integer = 0
        Dim itemsAddedCount As Integer = 0

        Try
            debugText = "Getting DB Connection to add an hour"
            ___BRDebug.Append(debugText)

            ' The connection is disposed at the end of the Using block, so the repeated cn.Close
            ' calls on the failure paths only close it earlier.
            Using cn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Try
                    debugText = "Get transaction object"
                    ___BRDebug.Append(debugText)
                    Using transaction = cn.BeginTransaction 'Note: disposing the transaction will roll it back, this in the words of Microsoft is: "This method must also be called if the transaction is committed. Otherwise, the connection can remain open in an ongoing transaction."
                        ' A single insert command is reused for every item.
                        ' SetValuesIntoLogCommand overwrites its parameter values before each
                        ' execution.
                        Dim command As SqlCommand = GetInsertCommand(cn, transaction)

                        'Do we need to skip indexes?
                        For i = 0 To items.Count - 1
                            ' Null entries are skipped here and again in the walk, so they neither
                            ' count nor get written.
                            If items(i) IsNot Nothing Then
                                With items(i)
                                    'The idea is to count unplaceables and skip that number of LogOrders if any are encountered (Unplaceables don't have an order until the end of the segment if they are placed)
                                    If .ItemType = MyriadMediaEngineCore5.MyriadItemTypes.Song AndAlso (.ItemStatus And LogItemStatusEnum.Good) = 0 Then
                                        failCount += 1
                                    End If
                                End With
                            End If
                        Next

                        'Project how many items will get added and if that will go outside SQL's current range, calculate an itemIncrement which will allow a full day or many repeated full days to be added
                        Dim itemIncrement = CInt(SequenceLastHourIndex() / (items.Count + failCount * 10 + 3)) 'this seems like it goes overboard to be safe but if someone doesn't start a day at 0000UTC then missing segments might push the system to the limit, with this we'll always have a bit of room for errors.

                        ' The divisor reserves ten slots for each failed song plus three spare
                        ' slots. For example, if SequenceLastHourIndex returned 1000 for 20 items
                        ' with 2 failed songs, the divisor is 20 + 20 + 3 = 43. The value 1000 /
                        ' 43 is about 23.26, and CInt gives an increment of 23.
                        debugText = "starting Item walk"
                        ___BRDebug.Append(debugText)

                        ' sequenceIndex starts at 0 and is reset to HourStartIndex by the leading
                        ' HourStart. Every later item adds to it, so indexes rise strictly in list
                        ' order.
                        Dim sequenceIndex As Integer
                        For i = 0 To logItems.Count - 1
                            Dim logItem As LogItem = logItems(i)
                            If logItem Is Nothing Then
                                Continue For
                            End If
                            Dim addLogItem As Boolean = True
                            With logItem
                                ' The base is stamped onto each item, including HourStart items
                                ' that are later skipped, so the caller's objects reflect the hour
                                ' they were offered for.
                                .SequenceBase = sequenceBase
                                ' Items without an estimated start default to the top of the hour.
                                ' The timing update after commit can then replace that value.
                                If .EstimatedStartDateTimeUtc = Nothing Then
                                    .EstimatedStartDateTimeUtc = hourDateTimeStartUtc
                                End If
                                Select Case .ItemType
                                    Case MyriadMediaEngineCore5.MyriadItemTypes.Song
                                        ' A Good song advances by one increment. A song without
                                        ' the Good flag leaves a gap ten times wider, matching the
                                        ' ten slots each one reserved in the divisor.
                                        If (.ItemStatus And LogItemStatusEnum.Good) <> 0 Then
                                            sequenceIndex += itemIncrement
                                        Else
                                            sequenceIndex += itemIncrement * 10
                                        End If
                                    Case MyriadMediaEngineCore5.MyriadItemTypes.HourStart
                                        ' Only the first HourStart is normalised: its reference
                                        ' and estimated start are set to the top of the hour, it
                                        ' is marked Good, and it is set to auto chain.
                                        If i = 0 Then
                                            sequenceIndex = HourStartIndex()
                                            .ReferenceDateTimeUtc = hourDateTimeStartUtc
                                            .EstimatedStartDateTimeUtc = hourDateTimeStartUtc
                                            .ItemStatus = LogItemStatusEnum.Good
                                            .ChainType = LogItemChainTypeEnum.Auto
                                        Else
                                            ' A second HourStart inside the list is not inserted,
                                            ' but it still receives the current sequence index
                                            ' below.
                                            addLogItem = False
                                            'Do not add Hour items anywhere but the beginning
                                        End If
                                    Case Else
                                        sequenceIndex += itemIncrement
                                End Select
                                ' This runs for skipped items too, so a dropped HourStart shares
                                ' the index of the item before it.
                                .SequenceIndex = sequenceIndex
                            End With
                            If addLogItem = True Then
                                Try
                                    SetValuesIntoLogCommand(logItem, command, False)

                                    ' The insert command ends by selecting SCOPE_IDENTITY, so the
                                    ' scalar result is the new row's Reference. Notes and rejected
                                    ' items are keyed on it.
                                    Dim reference As Object = DatabaseFn.ExecuteScalarRetry(command, 5, 10)
                                    logItem.Reference = CInt(reference)
                                    debugText = $"Written new LogItem {reference.ToString}"
                                    ___BRDebug.Append(debugText)
                                    itemsAddedCount += 1
                                    ' Rejected items are written only when present. A False result
                                    ' aborts the hour and rolls back every item inserted so far.
                                    If logItem.RejectedItems IsNot Nothing AndAlso logItem.RejectedItems.Count > 0 Then
                                        If WriteItemTestedRejectedItems(logItem, cn, transaction, silentMode:=silentMode) = False Then
                                            transaction.Rollback()
                                            cn.Close()
                                            ___BRDebug.ExitMethod($"Failed to AddHour while writing logitem rejected items")
                                            Return False
                                        End If
                                    End If
                                    ' Notes are written for every inserted item, even one with no
                                    ' notes, because WriteItemNotes first clears any existing
                                    ' notes for the reference.
                                    If WriteItemNotes(logItem, cn, transaction, silentMode:=silentMode) = False Then
                                        transaction.Rollback()
                                        cn.Close()
                                        cn.Close()
                                        ___BRDebug.ExitMethod($"Failed to AddHour while writing logitem notes")
                                        Return False
                                    End If
                                Catch ex As Exception
                                    ' Any exception while writing one item, including a failed
                                    ' identity cast, rolls back the entire hour rather than
                                    ' keeping the items that were already inserted.
                                    transaction.Rollback()
                                    cn.Close()
                                    ___BRDebug.ReportError($"adding the log item '{logItem.ToString}' to the log", ex, silentMode)
                                    cn.Close()
                                    ___BRDebug.ExitMethod($"Failed to AddHour")
                                    Return False
                                End Try
                            End If
                        Next

                        Try
                            debugText = "AddHour CommitTrans"
                            ___BRDebug.Append(debugText)

                            ' Nothing is visible to other connections until this commit, so a
                            ' failure here leaves the log without any of the hour's items.
                            transaction.Commit()
                        Catch ex As Exception
                            debugText = "Error committing/rolling back the transaction " & Err.Description
                            ___BRDebug.Append(debugText)
                            ___BRDebug.ReportError($"saving the new hour for {hourDateTimeStartUtc.ToLocalTime.ToString} to the log", ex, silentMode)
                            cn.Close()
                            ___BRDebug.ExitMethod($"Failed to AddHour")
                            Return False
                        End Try
                        ' Explicit disposal of the shared insert command happens only on the
                        ' success path.
                        If command IsNot Nothing Then
                            command.Dispose()
                            command = Nothing
                        End If
                        cn.Close()
                    End Using
                Catch ex As Exception
                    ' This handler also catches exceptions from building the insert command and
                    ' from the counting loop, not only from BeginTransaction.
                    ___BRDebug.ReportError($"getting a Transaction Object to add an hour to the log ({hourDateTimeStartUtc.ToLocalTime.ToString})", ex, silentMode)
                    cn.Close()
                    ___BRDebug.ExitMethod($"Failed to get Transaction Object")
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ' This outer handler covers failures to open the connection.
            ___BRDebug.ReportError($"opening a connection to the database to update add the hour '{hourDateTimeStartUtc.ToLocalTime.ToString}'", ex, silentMode)
            ___BRDebug.ExitMethod($"Failed to AddHour")
            Return False
        End Try


        ' Start times are recalculated from index 0 of the new hour, using auto fade information,
        ' and the resulting timing changes are written back. This step runs outside the committed
        ' transaction.
        If updateTiming = True Then
            Dim changes = New ILog.UpdateStartTimesStructure
            changes.StartSequenceBase = sequenceBase
            changes.StartSequenceIndex = 0
            changes.BaseStartDateTimeUtc = hourDateTimeStartUtc.ToUniversalTime
            changes.UseAutoFadeInfo = True
            changes.WriteTimingChanges = True

            debugText = "Updating Hour Start Times"
            ___BRDebug.Append(debugText)

            PrvUpdateHourStartTimes(changes, silentMode)
        End If

        ' Start and end are both the caller's original time, not the truncated hour start. The
        ' event is raised whether or not timing was updated.
        RaiseEvent HoursChangedEvent(Me, hourDateTimeUtc, hourDateTimeUtc, ILog.HoursChangeTypeEnum.HourAdded)

        ___BRDebug.ExitMethod2(DebugThis, "Success")
        Return True
    End Function
    ''' <summary>
    ''' Lets code outside the class raise HoursChangedEvent with any range and change type, for
    ''' example after bulk edits that bypass AddHourInternal.
    ''' </summary>
    Public Sub TriggerHoursChangedEvent(startHourUtc As Date, endHourUtc As Date, changeType As ILog.HoursChangeTypeEnum)
        RaiseEvent HoursChangedEvent(Me, startHourUtc, endHourUtc, changeType)
    End Sub

    ''' <summary>
    ''' Replaces all stored notes for the item: it deletes every note row for its Reference and then
    ''' inserts the current Notes in list order. It runs on the caller's transaction, so a False
    ''' result leaves the rollback to the caller.
    ''' </summary>
    Private Function WriteItemNotes(logItem As LogItem, connection As SqlConnection, transaction As SqlTransaction, silentMode As Boolean) As Boolean
        Const DebugThis As DebugMode = DebugMode.Maximum
        ___BRDebug.EnterMethod2(DebugThis, "")
        If logItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugThis, "No LogItem Supplied")
            Return False
        End If
        ' Reference is an Integer, so Nothing means 0, and an item that was never inserted cannot
        ' have notes written.
        If logItem.Reference = Nothing Then
            ___BRDebug.ExitMethod2(DebugThis, "LogItem doesn't have a reference")
            Return False
        End If
        If connection Is Nothing Then
            ___BRDebug.ExitMethod2(DebugThis, "No connection supplied")
            Return False
        End If
        With logItem

            'Remove any notes the log has but is each reference with this item reference so we can reupload them
            Dim commandText As String = $"DELETE FROM [{_NotesTableName}] WHERE LogReference=@LogReference"
            ' The delete runs before any insert so a rewrite never duplicates earlier notes. It
            ' succeeds when there is nothing to delete.
            Using deleteCmd As New SqlCommand(commandText, connection, transaction)
                deleteCmd.Parameters.Add("@LogReference", SqlDbType.Int).Value = .Reference
                Try
                    DatabaseFn.ExecuteScalarRetry(deleteCmd, 5, 10)
                Catch ex As Exception
                    ___BRDebug.ReportError($"removing any old Notes Names for Log item {.Reference}", ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugThis, "failed to delete from LogNotes")
                    Return False
                End Try
            End Using

            ' With null or empty Notes, the item ends with no note rows because of the delete
            ' above.
            If .Notes IsNot Nothing AndAlso .Notes.Count > 0 Then

                'now insert the notes in the new order to ensure sequence reflects
                Dim sqlCommand As String
                Dim xmlDom As XElement = <sql>
                                                 INSERT INTO [LogNotes] (LogReference,NoteType,Notes)
                                                 VALUES(@LogReference,@NoteType,@Notes)
                                             </sql>
                sqlCommand = xmlDom.Value
                ' The parameters are created once with placeholder values and then reassigned for
                ' each note, so one prepared command serves the whole list.
                Using command As New SqlCommand(ProcessSqlString(sqlCommand).Trim, connection, transaction)
                    command.Parameters.Add("@LogReference", SqlDbType.Int).Value = .Reference
                    command.Parameters.Add("@NoteType", SqlDbType.Int).Value = 0
                    command.Parameters.Add("@Notes", SqlDbType.NVarChar).Value = ""
                    For Each note In .Notes
                        With note
                            command.Parameters("@NoteType").Value = .NoteType
                            ' A null note text is stored as an empty string.
                            command.Parameters("@Notes").Value = If(.Notes, "")
                        End With
                        Try
                            ' Unlike the delete, each insert runs once without retry. The first
                            ' failing note stops the loop and returns False.
                            command.ExecuteNonQuery()
                        Catch ex As Exception
                            ___BRDebug.ReportError($"adding the Note '{note.ToString}' to Log item {logItem.Reference}", ex, silentMode)
                            ___BRDebug.ExitMethod2(DebugThis, "failed to insert into LogNotes")
                            Return False
                        End Try
                    Next
                End Using
            End If
        End With

        ___BRDebug.ExitMethod2(DebugThis, "")
        Return True
    End Function
    ''' <summary>
    ''' Links each rejected item to the log row and passes the list to
    ''' _MyriadDatabase.WriteRejectedItems on the caller's connection and transaction. A missing or
    ''' empty list counts as success.
    ''' </summary>
    Private Function WriteItemTestedRejectedItems(logItem As LogItem, connection As SqlConnection, transaction As SqlTransaction, silentMode As Boolean) As Boolean
        Const DebugThis As DebugMode = DebugMode.Maximum
        ___BRDebug.EnterMethod2(DebugThis, "")

        If logItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugThis, "No LogItem Supplied")
            Return False
        End If
        If logItem.Reference = Nothing Then
            ___BRDebug.ExitMethod2(DebugThis, "LogItem doesn't have a reference")
            Return False
        End If
        If logItem.RejectedItems Is Nothing OrElse logItem.RejectedItems.Count = 0 Then
            ___BRDebug.ExitMethod2(DebugThis, "Completed - LogItem has no RejectedItems")
            Return True
        End If
        ' The rejected-items write is only attempted when _MyriadDatabase is a MyriadDatabase
        ' instance. Any other implementation makes this step fail.
        If (TypeOf _MyriadDatabase Is MyriadDatabase) = False Then
            ___BRDebug.ExitMethod2(DebugThis, "Failed - Not a full MyriadDatabase object")
            Return False
        End If
        If connection Is Nothing Then
            ___BRDebug.ExitMethod2(DebugThis, "No connection supplied")
            Return False
        End If

        ' The rejected items are modified in place, so the caller's list carries the new log
        ' Reference and SequenceBase after the call.
        For Each aRejectedItem In logItem.RejectedItems
            aRejectedItem.LogReference = logItem.Reference
            aRejectedItem.LogSequenceBase = logItem.SequenceBase
        Next

        Dim localResult As BooleanResult
        localResult = _MyriadDatabase.WriteRejectedItems(logItem.RejectedItems, connection, transaction)

        ___BRDebug.ExitMethod2(DebugThis, "")
        ' A null result is treated as failure. Otherwise the write's own Result flag is returned.
        If localResult Is Nothing Then
            Return False
        End If
        Return localResult.Result
    End Function

    Private Function GetUpdateCommand(ByVal connection As SqlConnection, ByVal transaction As SqlTransaction, isDisplayItemOnly As Boolean) As SqlCommand
        If connection Is Nothing Then
            Return Nothing
        End If

        Dim sqlCommand As String = ""
        ' The display-only variant updates a smaller column set. It leaves original flags,
        ' reference length, external and id columns, album, Information3 to 6 and their strings,
        ' scheduler settings, end triggers and last-edit fields untouched.
        If isDisplayItemOnly = True Then
            Dim xmlDom As XElement = <xml>UPDATE [Log] SET
                                           [StationId]=@StationId
                                           ,[SequenceBase]=@SequenceBase,[SequenceIndex]=@SequenceIndex
                                           ,[ItemType]=@ItemType
                                           ,[ItemStatus]=@ItemStatus
                                           ,[ItemFlags]=@ItemFlags
                                           ,[CreatedDateUtc]=@CreatedDateUtc
                                           ,[LastModifiedDateUtc]=@LastModifiedDateUtc
                                           ,[EstimatedStartDateUtc]=@EstimatedStartDateUtc
                                           ,[PlayingLocation]=@PlayingLocation,[PlayingState]=@PlayingState
                                           ,[PlayedDateUtc]=@PlayedDateUtc,[PlayedLength]=@PlayedLength,[PlayedLocation]=@PlayedLocation
                                           ,[ReferenceDateUtc]=@ReferenceDateUtc
                                           ,[ActualLength]=@ActualLength
                                           ,[ItemReference]=@ItemReference
                                           ,[ExtSchedulerReference]=@ExtSchedulerReference
                                           ,[MediaId]=@MediaId
                                           ,[ItemTitle]=@ItemTitle
                                           ,[ArtistName1]=@ArtistName1
                                           ,[ArtistName2]=@ArtistName2
                                           ,[ArtistName3]=@ArtistName3
                                           ,[ChainType]=@ChainType
                                           ,[Information1]=@Information1,[Information2]=@Information2
                                           ,[InformationString1]=@InformationString1,[InformationString2]=@InformationString2
                                           ,[StartOffset]=@StartOffset
                                           ,[ExtroOffset]=@ExtroOffset
                                           ,[VolumePoints]=@VolumePoints 
                                           ,[AutoTrimMode]=@AutoTrimMode,[AutoTrim]=@AutoTrim,[AutoTrimPlayRate]=@AutoTrimPlayRate
                                           ,[FailureCode]=@FailureCode
                                    WHERE Reference=@Reference
                                </xml>
            sqlCommand = xmlDom.Value
        Else
            Dim xmlDom As XElement = <xml>UPDATE [Log] SET
                                           [StationId]=@StationId
                                           ,[SequenceBase]=@SequenceBase,[SequenceIndex]=@SequenceIndex
                                           ,[ItemType]=@ItemType
                                           ,[ItemStatus]=@ItemStatus
                                           ,[ItemFlags]=@ItemFlags
                                           ,[OriginalItemFlags]=@OriginalItemFlags
                                           ,[CreatedDateUtc]=@CreatedDateUtc
                                           ,[LastModifiedDateUtc]=@LastModifiedDateUtc
                                           ,[EstimatedStartDateUtc]=@EstimatedStartDateUtc
                                           ,[PlayingLocation]=@PlayingLocation,[PlayingState]=@PlayingState
                                           ,[PlayedDateUtc]=@PlayedDateUtc,[PlayedLength]=@PlayedLength,[PlayedLocation]=@PlayedLocation
                                           ,[ReferenceDateUtc]=@ReferenceDateUtc
                                           ,[ReferenceLength]=@ReferenceLength
                                           ,[ActualLength]=@ActualLength
                                           ,[ItemReference]=@ItemReference
                                           ,[ExtSchedulerReference]=@ExtSchedulerReference
                                           ,[MediaId]=@MediaId
                                           ,[MediaExternalReference]=@MediaExternalReference
                                           ,[ItemNumber]=@ItemNumber
                                           ,[ItemTitle]=@ItemTitle,[ItemTitleId]=@ItemTitleId
                                           ,[ArtistName1]=@ArtistName1,[ArtistId1]=@ArtistId1
                                           ,[ArtistName2]=@ArtistName2,[ArtistId2]=@ArtistId2
                                           ,[ArtistName3]=@ArtistName3,[ArtistId3]=@ArtistId3
                                           ,[AlbumTitle]=@AlbumTitle,[AlbumId]=@AlbumId
                                           ,[ChainType]=@ChainType
                                           ,[Information1]=@Information1,[Information2]=@Information2,[Information3]=@Information3,[Information4]=@Information4,[Information5]=@Information5,[Information6]=@Information6
                                           ,[InformationString1]=@InformationString1,[InformationString2]=@InformationString2,[InformationString3]=@InformationString3,[InformationString4]=@InformationString4,[InformationString5]=@InformationString5,[InformationString6]=@InformationString6
                                           ,[SchedulerSettings]=@SchedulerSettings
                                           ,[StartOffset]=@StartOffset
                                           ,[ExtroOffset]=@ExtroOffset
                                           ,[VolumePoints]=@VolumePoints 
                                           ,[EndTriggers]=@EndTriggers
                                           ,[AutoTrimMode]=@AutoTrimMode,[AutoTrim]=@AutoTrim,[AutoTrimPlayRate]=@AutoTrimPlayRate
                                           ,[LastEditLocationId]=@LastEditLocationId
                                           ,[LastMajorEditAction]=@LastMajorEditAction
                                           ,[FailureCode]=@FailureCode
                                    WHERE Reference=@Reference
                                </xml>
            sqlCommand = xmlDom.Value
        End If

        ' Strips pairs of spaces left by the XML literal's indentation. Newlines remain, so the
        ' SQL tokens stay separated.
        sqlCommand = sqlCommand.Replace("  ", "")

        sqlCommand = ProcessSqlString(sqlCommand)

        Dim command As SqlCommand
        ' Without a transaction the command runs in autocommit mode on the connection.
        If transaction IsNot Nothing Then
            command = New SqlCommand(sqlCommand, connection, transaction)
        Else
            command = New SqlCommand(sqlCommand, connection)
        End If

        ' The third argument is the same True used by the insert builder. The display-only flag is
        ' passed so the parameters follow the chosen column set.
        AddParamsToLogCommand(command, isDisplayItemOnly, True)
        ' @Reference starts at 0 and must be set by the caller, or no row is updated.
        command.Parameters.Add("@Reference", SqlDbType.Int).Value = 0

        Return command
    End Function
    ''' <summary>
    ''' Builds the Log INSERT used by AddHourInternal, covering the same full column set as the
    ''' non-display update.
    ''' </summary>
    Private Function GetInsertCommand(ByVal connection As SqlConnection, ByVal transaction As SqlTransaction) As SqlCommand
        If connection Is Nothing Then
            Return Nothing
        End If

        Dim xmlDom As XElement =
                            <xml>INSERT INTO [Log]
                                   ([StationId]
                                   ,[SequenceBase],[SequenceIndex]
                                   ,[ItemType]
                                   ,[ItemStatus]
                                   ,[ItemFlags]
                                   ,[OriginalItemFlags]
                                   ,[CreatedDateUtc]
                                   ,[LastModifiedDateUtc]
                                   ,[EstimatedStartDateUtc]
                                   ,[PlayingLocation],[PlayingState]
                                   ,[PlayedDateUtc],[PlayedLength],[PlayedLocation]
                                   ,[ReferenceDateUtc]
                                   ,[ReferenceLength],[ActualLength]
                                   ,[ItemReference]
                                   ,[ExtSchedulerReference]
                                   ,[MediaId]
                                   ,[MediaExternalReference]
                                   ,[ItemNumber]
                                   ,[ItemTitle],[ItemTitleId]
                                   ,[ArtistName1],[ArtistId1]
                                   ,[ArtistName2],[ArtistId2]
                                   ,[ArtistName3],[ArtistId3]
                                   ,[AlbumTitle],[AlbumId]
                                   ,[ChainType]
                                   ,[Information1],[Information2],[Information3],[Information4],[Information5],[Information6]
                                   ,[InformationString1],[InformationString2],[InformationString3],[InformationString4],[InformationString5],[InformationString6]
                                   ,[SchedulerSettings]
                                   ,[StartOffset],[ExtroOffset]
                                   ,[VolumePoints]
                                   ,[EndTriggers]
                                   ,[AutoTrimMode],[AutoTrim],[AutoTrimPlayRate]
                                   ,[LastEditLocationId],[LastMajorEditAction]
                                   ,[FailureCode])
                                VALUES
                                   (@StationId
                                   ,@SequenceBase
                                   ,@SequenceIndex
                                   ,@ItemType
                                   ,@ItemStatus
                                   ,@ItemFlags
                                   ,@OriginalItemFlags
                                   ,@CreatedDateUtc
                                   ,@LastModifiedDateUtc
                                   ,@EstimatedStartDateUtc
                                   ,@PlayingLocation,@PlayingState
                                   ,@PlayedDateUtc,@PlayedLength,@PlayedLocation
                                   ,@ReferenceDateUtc
                                   ,@ReferenceLength,@ActualLength
                                   ,@ItemReference
                                   ,@ExtSchedulerReference
                                   ,@MediaId
                                   ,@MediaExternalReference
                                   ,@ItemNumber
                                   ,@ItemTitle,@ItemTitleId
                                   ,@ArtistName1,@ArtistId1
                                   ,@ArtistName2,@ArtistId2
                                   ,@ArtistName3,@ArtistId3
                                   ,@AlbumTitle,@AlbumId
                                   ,@ChainType
                                   ,@Information1,@Information2,@Information3,@Information4,@Information5,@Information6
                                   ,@InformationString1,@InformationString2,@InformationString3,@InformationString4,@InformationString5,@InformationString6
                                   ,@SchedulerSettings
                                   ,@StartOffset,@ExtroOffset
                                   ,@VolumePoints
                                   ,@EndTriggers
                                   ,@AutoTrimMode,@AutoTrim,@AutoTrimPlayRate
                                   ,@LastEditLocationId,@LastMajorEditAction
                                   ,@FailureCode)
                        </xml>

        Dim sqlCommand As String = xmlDom.Value
        sqlCommand = sqlCommand.Replace("  ", "")

        sqlCommand = ProcessSqlString(sqlCommand)

        ' The insert and the identity select are sent as one batch, so ExecuteScalar returns the
        ' new row's int Reference from the same scope.
        sqlCommand = "BEGIN " & sqlCommand & " SELECT CAST(SCOPE_IDENTITY() AS int) END"

        Dim command As SqlCommand
        If transaction IsNot Nothing Then
            command = New SqlCommand(sqlCommand, connection, transaction)
        Else
            command = New SqlCommand(sqlCommand, connection)
        End If

        ' False selects the full parameter set, matching every column listed in the insert.
        AddParamsToLogCommand(command, False, True)

        Return command
    End Function



End Class
