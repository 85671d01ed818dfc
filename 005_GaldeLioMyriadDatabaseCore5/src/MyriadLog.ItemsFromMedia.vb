Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5


Partial Public Class MyriadLog
    Implements ILog, System.ComponentModel.INotifyPropertyChanged

#Region "Constructor and class variables"


#End Region

#Region "Log Item Status"


    Public Function WriteItemTimingChanges(params As ILog.WriteLogItemTimingChangesStruct, silentmode As Boolean) As Boolean


        ___BRDebug.EnterMethod($"(StationId:{_StationId})")


        ' A Nothing or empty item list returns False before the semaphore is taken. The hour
        ' duration is then not written either, even when WriteOverallHourDuration is set.
        If params.Items Is Nothing OrElse params.Items.Count = 0 Then
            ___BRDebug.ExitMethod($"(StationId:{_StationId}) No items to write")
            Return False
        End If

        ' Waits at most 5 seconds for the write semaphore. On timeout nothing is written, no
        ' item's SaveStatus changes, and the release in the Finally below is never reached,
        ' because that Try only starts after the semaphore is held.
        If Not _WritingItemStatusSemaphoreSlim.Wait(5000) Then
            ___BRDebug.ExitMethod($"(StationId:{_StationId}) Couldn't get WriteItemStatus Semaphore")
            Return False
        End If

        Try

            ___BRDebug.Append("Getting DB Connection to update Log entries", DebugMode.Normal, DebugIndent.None)
            Using connection As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Try

                    Dim sql As String = "UPDATE [" & _TableName & "] SET " &
                       "ItemStatus=@ItemStatus, " &
                       "ActualLength = @ActualLength, " &
                       "EstimatedStartDateUtc = @EstimatedStartDateUtc, " &
                       "LastEditLocationId=@LastEditLocationId," &
                       "LastModifiedDateUtc=GETUTCDATE() " &
                       "WHERE [Reference]=@Reference;"

                    Using command As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, connection)
                        With command
                            ' The parameters are created once with placeholder values and then
                            ' overwritten for each item, so one command serves the whole loop.
                            ' LastEditLocationId is fixed here and is the same for every row.
                            .Parameters.Add("@ItemStatus", SqlDbType.Int).Value = 0
                            .Parameters.Add("@ActualLength", SqlDbType.Float).Value = 0
                            .Parameters.Add("@EstimatedStartDateUtc", SqlDbType.DateTime2).Value = 0
                            .Parameters.Add("@Reference", SqlDbType.Int).Value = 0
                            .Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                            Dim counter As Integer = 0

                            ___BRDebug.Append($"(StationId:{_StationId}) Starting Item walk", DebugMode.Maximum, DebugIndent.None)

                            While counter < params.Items.Count

                                Dim item As LogItemTiming = params.Items(counter)

                                ' Only items marked SaveNeeded are written. Other items keep
                                ' their SaveStatus and cause no database call or event.
                                If item.SaveStatus = LogItemTiming.SaveStatusEnum.SaveNeeded Then
                                    ___BRDebug.Append($"Updating LogItem {item.ToString} start to {item.EstimatedStartDateTimeUtc.ToLocalTime.ToString}", DebugMode.Maximum, DebugIndent.None)
                                    Try
                                        .Parameters("@ItemStatus").Value = item.ItemStatus
                                        ' Lengths are stored as float seconds, so a length of
                                        ' 3:25 is written as 205.0.
                                        .Parameters("@ActualLength").Value = item.ActualLength.TotalSeconds
                                        .Parameters("@EstimatedStartDateUtc").Value = item.EstimatedStartDateTimeUtc

                                        .Parameters("@Reference").Value = item.ItemSequence.Reference

                                        ' ExecuteNonQueryRetry is called with 5 and 250. Zero
                                        ' affected rows means no row has this Reference; that
                                        ' item is marked SaveFailed and the loop carries on
                                        ' with the next item.
                                        If DatabaseFn.ExecuteNonQueryRetry(command, 5, 250) > 0 Then


                                            ' The event is raised before SaveStatus is set, so
                                            ' handlers still see the item as SaveNeeded.
                                            RaiseEvent ItemChangedEvent(Me, item.ItemSequence.Reference, ILog.ItemChangeTypeEnum.StartTimeUpdated, item.EstimatedStartDateTimeUtc)
                                            item.SaveStatus = LogItemTiming.SaveStatusEnum.SaveSuccess
                                        Else
                                            item.SaveStatus = LogItemTiming.SaveStatusEnum.SaveFailed
                                        End If
                                    Catch ex As SqlException
                                        ' Any exception stops the whole batch. Rows written
                                        ' earlier stay written and keep SaveSuccess, later
                                        ' items stay SaveNeeded, and the hour row is not
                                        ' updated.
                                        ___BRDebug.ReportError($"updating the start time/estimated length for the log item {item.ToString}", ex, True)
                                        ___BRDebug.ExitMethod($"(StationId:{_StationId}) Failed - Error updating LogItem")
                                        Return False
                                    Catch ex As Exception
                                        ___BRDebug.ReportError($"updating the start time/estimated length for the log item {item.ToString}", ex, True)
                                        ___BRDebug.ExitMethod($"(StationId:{_StationId}) Failed - Error updating LogItem")
                                        Return False
                                    End Try

                                End If

                                item = Nothing
                                counter += 1
                            End While

                            If params.WriteOverallHourDuration Then

                                ___BRDebug.Append($"(StationId:{_StationId}) Writing OverallHourDuration", DebugMode.Maximum, DebugIndent.None)

                                'We can't have both a DBNull and Nothing in a variable type - so use 0 instead of DBNull
                                'This just gets overwritten later anyway.

                                Dim reference As Integer = params.HourStartSequence.Reference


                                'reference will be 0 if Params.StartSequence was created from the DateTime
                                'due to undefined location on file it just sets the reference to 0 
                                'we need it for the next bit.

                                If reference = 0 Then
                                    ' A HourStartSequence built from a date carries Reference
                                    ' 0, so the real row reference is looked up before the
                                    ' hour row is rewritten.
                                    reference = ReadItemReference(params.HourStartSequence)
                                End If

                                'This can only operate on a real reference as it;s a re-write.
                                Dim sqlHour As String = "UPDATE [" & _TableName & "] SET " &
                                       "ActualLength = @ActualLength, " &
                                       "EstimatedStartDateUtc = @EstimatedStartDateUtc," &
                                       "LastModifiedDateUtc=GETUTCDATE() " &
                                       "WHERE [Reference]=@Reference;"

                                Using commandHour As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlHour, connection)
                                    With commandHour

                                        ' The hour row update sets only length and start time.
                                        ' ItemStatus and LastEditLocationId on that row are
                                        ' left as they are.
                                        .Parameters.Add("@Reference", SqlDbType.Int).Value = reference
                                        .Parameters.Add("@EstimatedStartDateUtc", SqlDbType.DateTime2).Value = params.HourBaseStartDateTime
                                        .Parameters.Add("@ActualLength", SqlDbType.Float).Value = params.OverallHourDuration.TotalSeconds

                                        Try

                                            ' The LengthUpdated event fires only when a row
                                            ' actually changed. A reference that matches no row
                                            ' is not treated as an error.
                                            If DatabaseFn.ExecuteNonQueryRetry(commandHour, 5, 250) > 0 Then
                                                RaiseEvent ItemChangedEvent(Me, reference, ILog.ItemChangeTypeEnum.LengthUpdated, params.OverallHourDuration)
                                            End If

                                        Catch ex As Exception
                                            ___BRDebug.ReportError($"writing the updated hour durations for the hour {params.HourBaseStartDateTime.ToLocalTime} to the log", ex, True)
                                            connection.Close()

                                            ___BRDebug.ExitMethod($"(StationId:{_StationId}) Failed - Error updating the Hour Start marker")

                                            Return False

                                        End Try

                                    End With
                                End Using

                            End If


                        End With

                        connection.Close()
                    End Using

                    ___BRDebug.ExitMethod($"(StationId:{_StationId}) Success")
                    ' Returns True even when some items ended as SaveFailed or the hour row
                    ' matched nothing. Callers must check each item's SaveStatus to know what
                    ' was saved.
                    Return True


                Catch ex As Exception
                    connection.Close()
                    ___BRDebug.ReportError($"getting a command Object to update the timings for the hour ({params.HourBaseStartDateTime.ToLocalTime.ToString})", ex, False)
                    ___BRDebug.ExitMethod($"(StationId:{_StationId}) Failed to get command Object")
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to update the start times for the hour '{params.HourBaseStartDateTime.ToLocalTime.ToString}'", ex, True)
            ___BRDebug.ExitMethod($"(StationId:{_StationId}) Failed to get connection")
            Return False
        Finally
            ' Runs on every exit from the Try, including the early Return False paths, so each
            ' successful Wait above is paired with exactly one Release.
            _WritingItemStatusSemaphoreSlim.Release()
        End Try

    End Function

#End Region

#Region "Create an instance based on a mediaItem"


    ''' <summary>
    ''' Fills an LogItem from the Media Item, with good defaults
    ''' </summary>
    ''' <param name="item">the logItem object to be completed</param>
    ''' <param name="mediaItem">The MediaItem object</param>
    ''' <param name="chainType">how the chain type of the item is set</param>
    ''' <returns>Success/Failure of option</returns>
    ''' <remarks></remarks>
    Public Function FillExistingLogItemFromMediaItem(item As LogItem, mediaItem As MediaItem, chainType As FillLogItemChainTypeEnum) As Boolean
        ' Either argument being Nothing returns False without touching the item.
        If item Is Nothing OrElse mediaItem Is Nothing Then Return False

        'Add the data
        With mediaItem
            ' The item type passed on is the media item's own ItemType, not one resolved
            ' through ranges as in GetNewLogItemFromMediaItem.
            Return FillLogItemFromMediaItem(item, mediaItem, .ItemType, chainType, _MyriadDatabase, _StationId, _AttributesStationId)
        End With
    End Function

    ''' <summary>
    ''' Gets a LogItem item from the Media Item object
    ''' it follows inheritance, so if the media() includes a sweeper - that is what we add
    ''' </summary>
    ''' <param name="mediaItem">The media Item to Read</param>
    ''' <returns>LogItem or Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetNewLogItemFromMediaItem(mediaItem As MediaItem) As LogItem Implements ILog.GetNewLogItemFromMediaItem
        Return GetNewLogItemFromMediaItem(mediaItem, Nothing)
    End Function

    ''' <summary>
    ''' Gets a LogItem item from the Media Item object
    ''' it follows inheritance, so if the media() includes a sweeper - that is what we add
    ''' </summary>
    ''' <param name="mediaItem">The media Item to Read</param>
    ''' <param name="mediaRanges">Theoretically, the ranges under which this media was matched</param>
    ''' <returns>LogItem or Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetNewLogItemFromMediaItem(mediaItem As MediaItem, mediaRanges As List(Of MediaRange)) As LogItem
        If mediaItem Is Nothing Then Return Nothing

        'Work out the media type from the ItemTypeIds
        Dim mediaType As MyriadMedia.ReadItemTypeResult = _MyriadDatabase.Media.ReadItemTypeByMediaItem(mediaItem, MyriadMedia.ItemSourceFlags.Ranges, mediaRanges)

        Dim newItem2 As LogItem


        If mediaType.ItemSource = MyriadMedia.ItemSourceFlags.MediaItemType Then

            'Ok, returns a MediaItemType
            'looks dodgy but changing it would require so much extra renaming just to avoid this
            'Will leave for now
            Dim type As MediaItemTypes = mediaType.ItemType

            newItem2 = New LogItem

            ' The chain type comes from IsSweeper converted to FillLogItemChainTypeEnum. A
            ' failed fill returns Nothing rather than a partly filled item.
            If FillLogItemFromMediaItem(newItem2, mediaItem, mediaType.ItemType, CType(mediaType.IsSweeper, FillLogItemChainTypeEnum), _MyriadDatabase, _StationId, _AttributesStationId) Then
                Return newItem2
            Else
                Return Nothing
            End If


        Else

            'retuens a MyriadType

            Dim newItem3 As New LogItem

            Dim type As MediaItemTypes = mediaType.ItemType

            If FillLogItemFromMediaItem(newItem3, mediaItem, mediaType.ItemType, CType(mediaType.IsSweeper, FillLogItemChainTypeEnum), _MyriadDatabase, _StationId, _AttributesStationId) Then
                Return newItem3
            Else
                Return Nothing
            End If

        End If

    End Function

    ''' <summary>
    ''' Gets a LogItem item from the mediaitem
    ''' </summary>
    ''' <param name="mediaId">The media ID to read</param>
    ''' <returns>LogItem or Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetNewLogItemFromMediaId(mediaId As Integer) As LogItem
        'Use this because we always wanbt the station anmd Actual Durations
        Const Includes As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.None
        ' A mediaId of 0 returns Nothing without reading the library.
        If mediaId = 0 Then Return Nothing
        ' Durations must be included because the item lengths are taken from Extro.Start.
        Dim w As MediaItem = _MyriadDatabase.Media.ReadItem(mediaId, _AttributesStationId, Includes, True, True)
        Return GetNewLogItemFromMediaItem(w)
    End Function


    ''' <summary>
    ''' fills the basic stuff needed to create an item in Log
    ''' </summary>
    ''' <param name="logItem">The Log Item making function</param>
    ''' <param name="mediaItem">The media item</param>
    ''' <param name="itemType"></param>
    ''' <returns>success/Failure</returns>
    ''' <remarks>As it may be called as a result of an Insert - do not include the reference</remarks>
    Public Shared Function FillLogItemFromMediaItem(logItem As LogItem, mediaItem As MediaItem, itemType As MediaItemTypes, chainType As FillLogItemChainTypeEnum, databaseBasic As MyriadDatabaseBase, stationId As Integer, attributesStationId As Integer) As Boolean
        ___BRDebug.EnterMethod($"mediaItem={If(mediaItem Is Nothing, "[Nothing]", mediaItem.ToString)},itemType={itemType},chainType={chainType},stationId={stationId}")
        If mediaItem Is Nothing Then
            ___BRDebug.ExitMethod("no media item")
            Return False
        End If

        If logItem Is Nothing Then logItem = New LogItem

        'Add the data
        With logItem

            .MediaItem = mediaItem
            .InformationLevel = .InformationLevel Or LogItem.AdditionalInfoEnum.MediaItem

            'Work out whether the ItemType is a myriad item type
            'If Not so it's a media type so convert it.
            If MediaEngCoreShared.IsMyriadTypeMediaItem(CType(itemType, MyriadItemTypes)) Then
                ' When itemType is a Myriad item type, the actual type is worked out from the
                ' media item itself. Otherwise itemType is cast across directly.
                .ItemType = MediaEngCoreShared.GetMyriadItemTypeFromMediaItem(mediaItem)
            Else
                .ItemType = CType(itemType, MyriadItemTypes)
            End If

            .ItemStatus = LogItemStatusEnum.Good
            .MediaId = mediaItem.MediaId
            ' Both lengths end at the extro start point. With the extro starting at 3:20,
            ' ActualLength and ReferenceLength are both 3:20.
            .ActualLength = mediaItem.Extro.Start
            .ReferenceLength = mediaItem.Extro.Start


            ' Any other chain type leaves ChainType unchanged. Auto also leaves it unchanged
            ' when the station settings come back as Nothing.
            Select Case chainType
                Case FillLogItemChainTypeEnum.ForceToSweeper
                    .ChainType = LogItemChainTypeEnum.Sweep
                Case FillLogItemChainTypeEnum.Auto

                    'determine chain type
                    If mediaItem.ItemType = MediaItemTypes.Sweep Then
                        .ChainType = LogItemChainTypeEnum.Sweep
                    ElseIf Not databaseBasic Is Nothing Then
                        Dim stationSettings As StationSettings = databaseBasic.GetStationSettings(stationId, True)
                        If Not stationSettings Is Nothing Then
                            ' With NewItemsStopAtEnd set, new non-sweeper items stop at their
                            ' end; otherwise they chain automatically.
                            .ChainType = CType(IIf(stationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Stop, LogItemChainTypeEnum.Auto), LogItemChainTypeEnum)
                        End If
                    Else
                        .ChainType = LogItemChainTypeEnum.Auto
                    End If
            End Select


            ' In VB a Nothing string compares equal to "", so an empty or Nothing DisplayAs
            ' falls back to ItemTitle.
            If mediaItem.DisplayAs > "" Then
                .ItemTitle = mediaItem.DisplayAs
            Else
                .ItemTitle = mediaItem.ItemTitle
            End If
            .ItemTitleId = mediaItem.ItemTitleId

            ' The list is cleared first so that refilling an existing item does not duplicate
            ' its artists.
            .Artists.Clear()
            ' DisplayBy replaces all artist names with a single entry. That entry keeps the
            ' first artist's id, or 0 when there are no artists.
            If mediaItem.DisplayBy > "" Then
                'This is only for NewsClips and resources
                Dim a As ArtistInfo = mediaItem.Artists.FirstOrDefault

                If a Is Nothing Then
                    'This way it doesn;t change.
                    .AddArtist(0, mediaItem.DisplayBy)
                Else
                    .AddArtist(a.ArtistId, mediaItem.DisplayBy)
                End If
            Else
                For Each a2 As ArtistInfo In mediaItem.Artists
                    ' Each artist is copied, so the log item does not share ArtistInfo
                    ' instances with the media item.
                    .AddArtist(New ArtistInfo(a2))
                Next
            End If

            'Sort out the notes
            If Not mediaItem.Notes Is Nothing Then

                For Each a As MediaNote In mediaItem.Notes

                    ' The notes collection is only created when the media item actually has
                    ' notes to add.
                    If .Notes Is Nothing Then .Notes = New ObjectModel.ObservableCollection(Of ItemNote)
                    .Notes.Add(New ItemNote(a.Notes, a.NoteType))

                    If .ItemType = MyriadItemTypes.Message Then
                        ' For message items these two note types also fill
                        ' InformationString(1) and set ItemReference.
                        If a.NoteType = 131 OrElse a.NoteType = 135 Then
                            .InformationString(1) = a.Notes
                            .ItemReference = "twitface"
                        End If
                    End If

                Next
                If .Notes IsNot Nothing AndAlso .Notes.Count > 0 Then .InformationLevel = .InformationLevel Or LogItem.AdditionalInfoEnum.FullNotes Or LogItem.AdditionalInfoEnum.HasNotes
            End If


            ' While we're here,  read in the attributes we need

            If Not databaseBasic Is Nothing Then
                Select Case .ItemType
                    Case MyriadItemTypes.ProgramElement, MyriadItemTypes.VoiceTrack, MyriadItemTypes.Commercial, MyriadItemTypes.Stationery
                        ' Attribute types 1 to 4 map to Information(2) through Information(5);
                        ' for example, type 3 is stored in Information(4).
                        For i As AttributeTypeInfo.AttributesTypeEnum = 1 To 4
                            ' Only a value that is zero or negative is replaced, so an
                            ' attribute already set on the log item is kept.
                            If .Information(1 + i) <= 0 Then
                                .Information(1 + i) = mediaItem.GetFirstAttribute(attributesStationId, i)
                            End If
                            ' Any nonzero attribute id counts as True. An attribute that is
                            ' not found leaves its description unchanged.
                            If (.Information(1 + i)) Then
                                Dim z As StationAttribute = databaseBasic.GetStationAttribute(attributesStationId, CType(.ItemType, MediaItemTypes), i, CInt(.Information(1 + i)))
                                If Not z Is Nothing Then
                                    .InformationString(1 + i) = z.Description
                                End If
                            End If
                        Next

                End Select
            End If

        End With


        ___BRDebug.ExitMethod("Success")

        Return True

    End Function

#End Region

#Region "Add an hour"

    Public Function AddEmptyHour(baseDate As Date, silentMode As Boolean) As Boolean
        ' Truncates to the start of the hour while keeping the Kind; 14:37:12 becomes
        ' 14:00:00.
        baseDate = baseDate.Date.AddHours(baseDate.Hour)
        Dim hs As New ILog.HourStartItem
        hs.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(baseDate)
        ' ToUniversalTime treats a Local or Unspecified Kind as local time and converts it. A
        ' Utc Kind is left unchanged.
        hs.HourStartDateTimeUtc = baseDate.ToUniversalTime
        hs.ShowTitle = "Automatically generated hour"
        hs.HourMode = DbCoreShared.QaeModeEnum.LiveAssist

        Return AddEmptyHour(hs, silentMode)
    End Function

    ''' <summary>
    ''' Adds an hour to a log, starting at the given time, either single or multiple
    ''' </summary>
    ''' <param name="hourStartLogItem">the start time in UTC</param>
    ''' <param name="silentMode">Don't send updates to clients</param>
    ''' <returns>success/failure</returns>
    ''' <remarks>called by CreateScheduleForWeek</remarks>
    Public Function AddEmptyHour(hourStartLogItem As ILog.HourStartItem, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod()

        'build the hour
        If hourStartLogItem Is Nothing Then
            ___BRDebug.ExitMethod("No hourstart Item")
            Return False
        End If

        ___BRDebug.Append(hourStartLogItem.ToString, DebugMode.Normal, DebugIndent.None)

        Dim hourList As LogItems

        hourList = New LogItems
        ' The new hour holds only its hour start item. AddHour is called with updateTiming and
        ' addToHistory both set and with empty action notes.
        hourList.Add(hourStartLogItem.GetAsLogItem)

        'If we don't have an error set then we have a complete hour
        'We also richly deserve a re-write.
        If AddHour(hourStartLogItem.HourStartDateTimeUtc, hourList, True, "", True, silentMode) Then
            ___BRDebug.ExitMethod("Successfully added")
            Return True
        Else
            ___BRDebug.ExitMethod("Failed to add hour")
            Return False
        End If

    End Function


    ''' <summary>
    ''' Used to add a whole hour into the log.
    ''' sets the item timings to start at the specified time
    ''' </summary>
    ''' <param name="hourDateTimeUtc"></param>
    ''' <param name="logItems"></param>
    ''' <param name="updateTiming">recalculate the timings (assuming they are wrong when importing from FRED)</param>
    ''' <param name="actionLogNotes"></param>
    ''' <param name="addToHistory"></param>
    ''' <param name="silentMode">if silentMode then don'y issue otices - used in daily maintenazce whwen we update hours as a batch</param>
    ''' <returns>Sucsess</returns>
    ''' <remarks>
    ''' This command also logs the end of the hour to History and updates the history table
    '''  Also called from Schedule (new schedule from existing schedule)
    ''' </remarks>
    Public Function AddHour(hourDateTimeUtc As Date, logItems As LogItems, updateTiming As Boolean, actionLogNotes As String, addToHistory As Boolean, silentMode As Boolean) As Boolean Implements ILog.AddHour

        ' The hour is always attempted first. The history entry is written whether or not that
        ' succeeds, and it records the outcome as Success or Failed.
        Dim result As Boolean = AddHourInternal(hourDateTimeUtc, logItems, updateTiming, silentMode)
        If addToHistory Then
            ' Date.MinValue is passed as the second date, so the history entry carries only
            ' the hour start.
            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded,
                                        hourDateTimeUtc, Date.MinValue,
                                        actionLogNotes,
                                        If(result, EventItem.DirectoryEventStatusEnum.Success, EventItem.DirectoryEventStatusEnum.Failed))
        End If
        Return result

    End Function

#End Region

End Class
