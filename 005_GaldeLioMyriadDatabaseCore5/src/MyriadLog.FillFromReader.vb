' Copies SQL result rows into LogItem objects for the log, and reads an hour's playout mode.
' FillLogItemFromSqlReader fills one existing item from the reader's current row. Depending on the
' additionalInfo flags, it also loads the linked media item through _MyriadDatabase.Media and
' reads the item's notes over a separate connection. FillLogDisplayItemsFromSqlReader advances the
' reader itself and builds a lighter display-only LogItem for every row, adding each to a
' collection at the front or the back. ReadHourMode queries the hour-start row of a sequence base
' for its mode. All three depend on class state held elsewhere: _MyriadDatabase, _StationSettings,
' _AttributesStationId and the table-name fields.
Option Explicit On
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.DatabaseFn

Partial Public Class MyriadLog
    Implements ILog, INotifyPropertyChanged

    '= Fields/Properties ==========================================================================================


    '= DB Table Names ======================================================================================


    '= Full Log Data Access =======================================================================================
    Private Function FillLogItemFromSqlReader(item As LogItem, sqlReader As SqlClient.SqlDataReader,
                                              additionalInfo As LogItem.AdditionalInfoEnum, silentMode As Boolean) As Boolean

        ' Each precondition failure writes a debug line and returns False. The caller only learns
        ' that the fill did not happen.
        If item Is Nothing Then
            ___BRDebug.Append("FillLogItemFromSqlReader exit - log item Is nothing", DebugMode.Normal, DebugIndent.None)
            Return False
        End If

        If sqlReader Is Nothing Then
            ___BRDebug.Append("FillLogItemFromSqlReader exit - reader Is nothing", DebugMode.Normal, DebugIndent.None)
            Return False
        End If

        ' HasRows only shows that the result set is not empty. This method never calls Read, so
        ' the caller must already have moved the reader onto the row to copy.
        If sqlReader.HasRows = False Then
            ___BRDebug.Append("FillLogItemFromSqlReader exit - reader has no rows", DebugMode.Normal, DebugIndent.None)
            Return False
        End If

        With item
            '== Item and Type info ========================================================================================================================

            .Reference = SafeItem(Of Integer)(sqlReader, "Reference", 0)
            .SequenceBase = SafeItem(Of Integer)(sqlReader, "SequenceBase", 0)
            .SequenceIndex = SafeItem(Of Integer)(sqlReader, "SequenceIndex", 0)
            .ItemType = SafeItem(Of MyriadItemTypes)(sqlReader, "ItemType", 0)

            '== Item status info ==========================================================================================================================

            .ItemStatus = SafeItem(Of LogItemStatusEnum)(sqlReader, "ItemStatus", Nothing)
            .ItemFlags = CType(SafeItem(Of Integer)(sqlReader, "ItemFlags", 0), LogItemFlagsEnum)
            ' Nothing for a DateTime is DateTime.MinValue. Stored times are UTC and are converted
            ' to local time before they go on the item.
            .CreatedDateTime = SafeItem(Of DateTime)(sqlReader, "CreatedDateUtc", Nothing).ToLocalTime
            .LastModifiedDateTime = SafeItem(Of DateTime)(sqlReader, "LastModifiedDateUtc", Nothing).ToLocalTime

            '== Reference info (to link with external system) =============================================================================================

            .ItemReference = SafeItem(Of String)(sqlReader, "ItemReference", Nothing)
            ' An empty string is normalised to Nothing, so a blank column and a missing reference
            ' look the same to later code.
            If .ItemReference = "" Then .ItemReference = Nothing

            Dim referenceDate As DateTime = SafeItem(Of DateTime)(sqlReader, "ReferenceDateUtc", Nothing)
            ' The reference date is only assigned when a real date is present. Its Kind is forced
            ' to UTC because the reader does not mark the stored value as UTC.
            If referenceDate > DateTime.MinValue Then .ReferenceDateTimeUtc = DateTime.SpecifyKind(referenceDate, DateTimeKind.Utc)

            ' Lengths and offsets are stored as seconds in a floating column. For example, 183.5
            ' becomes a TimeSpan of 3 minutes 3.5 seconds.
            .ReferenceLength = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "ReferenceLength", 0))
            .ExtSchedulerReference = SafeItem(Of String)(sqlReader, "ExtSchedulerReference", "")

            '== Playout info ==============================================================================================================================

            .PlayingLocation = SafeItem(Of Integer)(sqlReader, "PlayingLocation", Nothing)
            .PlayingState = SafeItem(Of LogItemPlayingStateEnum)(sqlReader, "PlayingState", Nothing)
            .PlayedDateTime = SafeItem(Of DateTime)(sqlReader, "PlayedDateUtc", Nothing).ToLocalTime
            .PlayedLength = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "PlayedLength", 0))

            Dim estStartDate As DateTime = SafeItem(Of DateTime)(sqlReader, "EstimatedStartDateUtc", Nothing)
            If estStartDate > DateTime.MinValue Then .EstimatedStartDateTimeUtc = DateTime.SpecifyKind(estStartDate, DateTimeKind.Utc)
            .ActualLength = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "ActualLength", Nothing))

            ' Passing DBNull.Value as the fallback separates a null column from a stored zero. A
            ' null StartOffset leaves the item's existing StartOffset untouched.
            If SafeItem(sqlReader, "StartOffset", DBNull.Value) IsNot DBNull.Value Then _
                    .StartOffset = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "StartOffset", 0))

            .ExtroOffset = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "ExtroOffset", 0))

            '== Log Info ==================================================================================================================================

            .ItemNumber = SafeItem(Of Integer)(sqlReader, "ItemNumber", 0)
            ' When no chain type is stored, the item falls back to Auto chaining.
            .ChainType = SafeItem(Of LogItemChainTypeEnum)(sqlReader, "ChainType", LogItemChainTypeEnum.Auto)

            '== Information fields ========================================================================================================================

            For cnt As Integer = 1 To 6
                ' Slots 1 to 6 are filled from columns Information1..Information6 and
                ' InformationString1..InformationString6. The display-only fill reads just five.
                .Information(cnt) = SafeItem(Of Single)(sqlReader, "Information" & cnt.ToString, 0)
                .InformationString(cnt) = SafeItem(Of String)(sqlReader, "InformationString" & cnt.ToString, "")
            Next

            '== SmartScheduler Settings and triggers ======================================================================================================

            Dim settingsData As String = SafeItem(Of String)(sqlReader, "SchedulerSettings", "")
            ' Comparing with > "" is true only for a non-empty string, so a null or empty column
            ' skips deserialisation.
            If settingsData > "" Then
                ' A JSON parse failure is swallowed, and SchedulerSettings keeps whatever value
                ' the item already had.
                Try
                    Dim schedulerSettings As LogItemSchedulerSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LogItemSchedulerSettings)(settingsData)
                    If schedulerSettings IsNot Nothing Then .SchedulerSettings = schedulerSettings
                Catch ex As Exception
                End Try
            End If

            '== Read triggers ==============================================================
            Dim triggerData As String = SafeItem(Of String)(sqlReader, "EndTriggers", "")
            If triggerData > "" Then
                Try
                    Dim triggerSettings As List(Of LogItem.EndTrigger) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of LogItem.EndTrigger))(triggerData)
                    ' Deserialised triggers are appended to any end triggers already on the item
                    ' rather than replacing them. The list is created only when there is something
                    ' to add.
                    If triggerSettings.Count > 0 Then
                        If .EndTriggers Is Nothing Then .EndTriggers = New List(Of LogItem.EndTrigger)
                        For Each et As LogItem.EndTrigger In triggerSettings
                            .EndTriggers.Add(et)
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If

            '== Media info ================================================================================================================================

            .ItemTitle = SafeItem(Of String)(sqlReader, "ItemTitle", Nothing)
            .ItemTitleId = SafeItem(Of Integer)(sqlReader, "ItemTitleId", 0)

            For cnt As Integer = 1 To 3
                ' Up to three artists are built from the ArtistId1..3 and ArtistName1..3 column
                ' pairs. Only those whose HasValue is true are added, in column order.
                Dim artist As New ArtistInfo(SafeItem(Of Integer)(sqlReader, "ArtistId" & cnt.ToInvariantString, 0), SafeItem(Of String)(sqlReader, "ArtistName" & cnt.ToInvariantString, ""))
                If artist.HasValue Then .AddArtist(artist)
            Next

            .MediaId = SafeItem(Of Integer)(sqlReader, "MediaId", 0)
            .MediaExternalReference = SafeItem(Of String)(sqlReader, "MediaExternalReference", "")

            ' The media item is read only when the MediaItem flag was requested, the item type is
            ' a media type or Calculated, and MediaId is nonzero.
            If ((additionalInfo And LogItem.AdditionalInfoEnum.MediaItem) = LogItem.AdditionalInfoEnum.MediaItem) Then
                If (MediaEngCoreShared.IsMyriadTypeMediaItem(.ItemType) OrElse
                    .ItemType = MyriadItemTypes.Calculated) Then
                    If (.MediaId <> 0) Then .MediaItem = _MyriadDatabase.Media.ReadItem(item.MediaId, _AttributesStationId, MediaItem.AdditionalInfoEnum.ExtraFields, True, silentMode)
                End If
            End If

            ' When the station prefers media titles and the media item has a title, the media
            ' item's title, title id and artists replace the values just read from the log row.
            If (.MediaItem IsNot Nothing) AndAlso (_StationSettings IsNot Nothing) AndAlso (_StationSettings.LogDisplay.PreferMediaItemTitles = True) Then
                If (.MediaItem.ItemTitle > "") Then
                    ' DisplayAs wins over ItemTitle. For example, ItemTitle "Song" with DisplayAs
                    ' "Song (Edit)" gives the log item the title "Song (Edit)".
                    If .MediaItem.DisplayAs > "" Then
                        .ItemTitle = .MediaItem.DisplayAs
                    Else
                        .ItemTitle = .MediaItem.ItemTitle
                    End If
                    .ItemTitleId = .MediaItem.ItemTitleId
                    ' The artist list is cleared before the check for media artists. A media item
                    ' with Artists set to Nothing therefore leaves the log item with no artists.
                    .Artists.Clear()
                    If .MediaItem.Artists IsNot Nothing Then
                        ' With DisplayBy set, a single artist named DisplayBy is added. It keeps
                        ' the first media artist's id, or 0 when the media item has no artists.
                        ' Without DisplayBy, each media artist is copied through the ArtistInfo
                        ' copy constructor.
                        If .MediaItem.DisplayBy > "" Then
                            Dim mainArtist As ArtistInfo = .MediaItem.Artists.FirstOrDefault
                            If mainArtist Is Nothing Then
                                .AddArtist(0, .MediaItem.DisplayBy)
                            Else
                                .AddArtist(mainArtist.ArtistId, .MediaItem.DisplayBy)
                            End If
                        Else
                            For Each ai As ArtistInfo In .MediaItem.Artists
                                .AddArtist(New ArtistInfo(ai))
                            Next
                        End If
                    End If
                End If
            End If

            '== Support information =======================================================================================================================

            Dim volumePointsJson As String = SafeItem(Of String)(sqlReader, "VolumePoints", Nothing)
            ' The raw JSON text, which may be Nothing, is passed on unparsed. SetVolumePoints does
            ' the interpretation.
            .SetVolumePoints(volumePointsJson)

            .AutoTrimMode = SafeItem(Of LogItem.AutoTrimModeEnum)(sqlReader, "AutoTrimMode", LogItem.AutoTrimModeEnum.None)
            .AutoTrim = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "AutoTrim", 0))
            ' A missing play rate falls back to 1, the normal speed factor.
            .AutoTrimPlayRate = SafeItem(Of Double)(sqlReader, "AutoTrimPlayRate", 1)

            ' The stored integer is cast straight to the flags enum, so combined failure bits
            ' survive as a bitwise value.
            .FailureCode = CType(SafeItem(Of Integer)(sqlReader, "FailureCode", 0), LogItemFailureCodeFlags)
            ' HasNotes is only ever set to True here, and only when the HasNotes flag was
            ' requested and the row names a first note. An item that already had it True is not
            ' reset.
            If ((additionalInfo And LogItem.AdditionalInfoEnum.HasNotes) <> 0) Then
                If SafeItem(Of Integer)(sqlReader, "FirstNoteReference", 0) > 0 Then .HasNotes = True
            End If

            ' LastEditLocationId and LastMajorEditAction are only assigned when their columns are
            ' not null, so null leaves the item's current values in place.
            If SafeItem(sqlReader, "LastEditLocationId", DBNull.Value) IsNot DBNull.Value Then
                .LastEditLocationId = SafeItem(Of Integer)(sqlReader, "LastEditLocationId", 0)
            End If

            If SafeItem(sqlReader, "LastMajorEditAction", DBNull.Value) IsNot DBNull.Value Then
                .LastMajorEditAction = SafeItem(Of LogItem.LastMajorEditActionEnum)(sqlReader, "LastMajorEditAction", LogItem.LastMajorEditActionEnum.Other)
            End If

            '== Read notes ================================================================================

            If ((additionalInfo And LogItem.AdditionalInfoEnum.FullNotes) <> 0) Then
                Try
                    ' The notes query runs on a new connection from GetNewDbConnection, not on the
                    ' connection behind sqlReader, which is still positioned on the current row.
                    Using sqlConnection As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                        ' The integer reference is formatted with the invariant culture, so the
                        ' SQL text does not depend on the machine's number format.
                        Dim sqlString As String = $"SELECT * FROM [{_NotesTableName}] WHERE LogReference={.Reference.ToInvariantString}"
                        Using sqlCmd As New SqlClient.SqlCommand(sqlString, sqlConnection)
                            Try
                                Dim sqlGetReader As SqlClient.SqlDataReader = ExecuteReaderRetry(sqlCmd, 5, 250)
                                Dim note As ItemNote
                                While sqlGetReader.Read = True
                                    note = New ItemNote
                                    note.Reference = SafeItem(Of Integer)(sqlGetReader, "Reference", 0)
                                    note.NoteType = SafeItem(Of NoteType.NotesTypeEnum)(sqlGetReader, "NoteType", 0)
                                    note.Notes = SafeItem(Of String)(sqlGetReader, "Notes", "")
                                    ' The Notes collection is created lazily on the first returned
                                    ' note. With no note rows, Notes keeps its previous value,
                                    ' possibly Nothing. Found notes are appended to any existing
                                    ' notes.
                                    If .Notes Is Nothing Then .Notes = New ObjectModel.ObservableCollection(Of ItemNote)
                                    .Notes.Add(note)
                                End While
                                sqlGetReader.Close()
                            Catch ex As Exception
                                Exit Try
                            End Try
                        End Using
                    End Using
                Catch ex As Exception
                    Exit Try
                End Try
            End If

            ' InformationLevel records which optional parts were requested for this fill, so later
            ' code can tell how complete the item is.
            .InformationLevel = additionalInfo

        End With

        ' True means the row was copied. It does not mean the optional media or notes loads
        ' succeeded.
        Return True
    End Function

    ''' <summary>
    ''' Returns False only for a null collection or reader. An empty result set counts as success
    ''' and adds nothing. Unlike the single-item fill, this loop calls Read itself and consumes
    ''' every row.
    ''' </summary>
    Private Function FillLogDisplayItemsFromSqlReader(items As LogItems, sqlReader As SqlClient.SqlDataReader, addReversed As Boolean, silentMode As Boolean) As Boolean
        If (items Is Nothing) OrElse (sqlReader Is Nothing) Then Return False

        If (sqlReader.HasRows = False) Then Return True

        '== Process data fields to create log items ====================================================================================================

        While sqlReader.Read = True

            '== Create and populate log items ====================================================================================================

            Dim displayItem As New LogItem
            With displayItem
                ' The flag marks each created item as a display-only item rather than one filled
                ' by the fuller per-item path.
                .IsDisplayItemOnly = True

                '== Item and Type info ========================================================================================================================

                .Reference = SafeItem(Of Integer)(sqlReader, "Reference", 0)
                .SequenceBase = SafeItem(Of Integer)(sqlReader, "SequenceBase", 0)
                .SequenceIndex = SafeItem(Of Integer)(sqlReader, "SequenceIndex", 0)
                .ItemType = SafeItem(Of MyriadItemTypes)(sqlReader, "ItemType", 0)

                '== Item status info ==========================================================================================================================

                .ItemStatus = SafeItem(Of LogItemStatusEnum)(sqlReader, "ItemStatus", Nothing)
                .ItemFlags = CType(SafeItem(Of Integer)(sqlReader, "ItemFlags", 0), LogItemFlagsEnum)
                .CreatedDateTime = SafeItem(Of DateTime)(sqlReader, "CreatedDateUtc", Nothing).ToLocalTime
                .LastModifiedDateTime = SafeItem(Of DateTime)(sqlReader, "LastModifiedDateUtc", Nothing).ToLocalTime

                '== Playout info ==============================================================================================================================

                .PlayingLocation = SafeItem(Of Integer)(sqlReader, "PlayingLocation", Nothing)
                .PlayingState = SafeItem(Of LogItemPlayingStateEnum)(sqlReader, "PlayingState", Nothing)
                .PlayedDateTime = SafeItem(Of DateTime)(sqlReader, "PlayedDateUtc", Nothing).ToLocalTime

                If SafeItem(sqlReader, "StartOffset", DBNull.Value) IsNot DBNull.Value Then _
                    .StartOffset = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "StartOffset", 0))
                .ExtroOffset = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "ExtroOffset", 0))

                ' These two dates are assigned as read, without the MinValue test or UTC
                ' SpecifyKind used in the single-item fill. A null column gives DateTime.MinValue
                ' here.
                .EstimatedStartDateTimeUtc = SafeItem(Of DateTime)(sqlReader, "EstimatedStartDateUtc", Nothing)
                .ReferenceDateTimeUtc = SafeItem(Of DateTime)(sqlReader, "ReferenceDateUtc", Nothing)

                .AutoTrimMode = SafeItem(Of LogItem.AutoTrimModeEnum)(sqlReader, "AutoTrimMode", LogItem.AutoTrimModeEnum.None)
                .AutoTrim = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "AutoTrim", 0))
                .AutoTrimPlayRate = SafeItem(Of Double)(sqlReader, "AutoTrimPlayRate", 1)
                .ActualLength = TimeSpan.FromSeconds(SafeItem(Of Double)(sqlReader, "ActualLength", Nothing))
                Dim volumePointsJson As String = SafeItem(Of String)(sqlReader, "VolumePoints", Nothing)
                .SetVolumePoints(volumePointsJson)

                '== Media info ================================================================================================================================

                .ItemTitle = SafeItem(Of String)(sqlReader, "ItemTitle", Nothing)

                For cnt As Integer = 1 To 3
                    ' Display artists carry only a name with id 0. Empty names are skipped, so
                    ' rows with no artists add none.
                    Dim artist As New ArtistInfo(0, SafeItem(Of String)(sqlReader, "ArtistName" & cnt.ToInvariantString, ""))
                    If artist.ArtistName > "" Then .AddArtist(artist)
                Next

                .MediaId = SafeItem(Of Integer)(sqlReader, "MediaId", 0)

                '== Refresh media info ========================================================================================================================

                If ((.MediaId > 0) And (MediaEngCoreShared.IsMyriadTypeMediaItem(.ItemType) OrElse .ItemType = MyriadItemTypes.Calculated)) Then

                    ' Without a database or media store, the media read is skipped, and the title
                    ' preference below sees MediaItem as Nothing.
                    If (_MyriadDatabase IsNot Nothing) AndAlso (_MyriadDatabase.Media IsNot Nothing) Then

                        '== We just want the extended info inc the timings ...
                        .MediaItem = _MyriadDatabase.Media.ReadItem(.MediaId, _AttributesStationId, MediaItem.AdditionalInfoEnum.ExtraFields, True, silentMode)
                        If .MediaItem IsNot Nothing Then

                            ' For media-list content types (all, rotate or random), the media
                            ' item's timing is recomputed from its related items, using this log
                            ' item's estimated start and sequence index.
                            Select Case .MediaItem.ContentType
                                Case MediaItem.ContentTypesEnum.MediaListAll, MediaItem.ContentTypesEnum.MediaListRotate, MediaItem.ContentTypesEnum.MediaListRandom
                                    .MediaItem.UpdateTimingFromRelated(.EstimatedStartDateTimeUtc, .SequenceIndex)
                            End Select

                        End If

                    End If

                    ' Applies the same title and artist substitution as the single-item fill,
                    ' including DisplayAs over ItemTitle and DisplayBy collapsing the artists into
                    ' one entry.
                    If (.MediaItem IsNot Nothing) AndAlso (_StationSettings IsNot Nothing) AndAlso (_StationSettings.LogDisplay.PreferMediaItemTitles = True) Then
                        If (.MediaItem.ItemTitle > "") Then
                            If .MediaItem.DisplayAs > "" Then
                                .ItemTitle = .MediaItem.DisplayAs
                            Else
                                .ItemTitle = .MediaItem.ItemTitle
                            End If
                            .ItemTitleId = .MediaItem.ItemTitleId
                            .Artists.Clear()
                            If .MediaItem.Artists IsNot Nothing Then
                                If .MediaItem.DisplayBy > "" Then
                                    Dim mainArtist As ArtistInfo = .MediaItem.Artists.FirstOrDefault
                                    If mainArtist Is Nothing Then
                                        .AddArtist(0, .MediaItem.DisplayBy)
                                    Else
                                        .AddArtist(mainArtist.ArtistId, .MediaItem.DisplayBy)
                                    End If
                                Else
                                    For Each ai As ArtistInfo In .MediaItem.Artists
                                        .AddArtist(New ArtistInfo(ai))
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

                '== Other info ================================================================================================================================

                .ChainType = SafeItem(Of LogItemChainTypeEnum)(sqlReader, "ChainType", LogItemChainTypeEnum.Auto)

                '== Information fields ========================================================================================================================

                For cnt As Integer = 1 To 5
                    ' Only information slots 1 to 5 are read for display items.
                    .Information(cnt) = SafeItem(Of Single)(sqlReader, "Information" & cnt.ToInvariantString, 0)
                    .InformationString(cnt) = SafeItem(Of String)(sqlReader, "InformationString" & cnt.ToInvariantString, "")
                Next
                .ItemReference = SafeItem(Of String)(sqlReader, "ItemReference", Nothing)
                If .ItemReference = "" Then .ItemReference = Nothing

                .ExtSchedulerReference = SafeItem(Of String)(sqlReader, "ExtSchedulerReference", "")
                .FailureCode = CType(SafeItem(Of Integer)(sqlReader, "FailureCode", 0), LogItemFailureCodeFlags)

                ' HasNotes is set from FirstNoteReference on every row, with no flag gate, because
                ' display items have no additionalInfo parameter.
                If SafeItem(Of Integer)(sqlReader, "FirstNoteReference", 0) > 0 Then .HasNotes = True

            End With

            ' With addReversed, each row is inserted at index 0, so the collection ends up in
            ' reverse reader order. For example, rows A, B, C are stored as C, B, A, ahead of any
            ' items already in the collection.
            If addReversed = True Then
                items.Insert(0, displayItem)
            Else
                items.Add(displayItem)
            End If

        End While


        '== Allset ===========================================================================================================================================

        Return True
    End Function


    ''' <summary>
    ''' Reads the mode stored in Information1 of the hour-start row, the row whose SequenceIndex
    ''' equals HourStartIndex() for the given sequence base. Returns True and the mode when the row
    ''' exists. With no row, it sets QueryLog and returns False. On an exception it returns False
    ''' and leaves returnHourMode unchanged.
    ''' </summary>
    Private Function ReadHourMode(sequenceBase As Integer, ByRef returnHourMode As DbCoreShared.QaeModeEnum, silentMode As Boolean) As Boolean

        ' A sequence base of zero is rejected before any connection is opened.
        If sequenceBase.Equals(0) = True Then
            ___BRDebug.Append("No Log Reference specifed when calling ReadHourMode", DebugMode.Normal, DebugIndent.None)
            Return False
        End If

        Try
            Using sqlConnection As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                ' The sequence values are passed as typed parameters. Only the table name is
                ' concatenated into the SQL text.
                Dim sqlexpression As String = "SELECT TOP 1 Information1,ItemFlags FROM [" & _TableName & "] WHERE [SequenceBase]=@SequenceBase AND [SequenceIndex]=@SequenceIndex;"
                Using sqlGetCmd As New SqlClient.SqlCommand(sqlexpression, sqlConnection)
                    sqlGetCmd.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                    sqlGetCmd.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = HourStartIndex()
                    Dim sqlReader As SqlClient.SqlDataReader = ExecuteReaderRetry(sqlGetCmd, 5, 250)
                    If (sqlReader.Read = True) Then
                        ' A null Information1 on an existing hour-start row is read as LiveAssist.
                        returnHourMode = SafeItem(Of DbCoreShared.QaeModeEnum)(sqlReader, "Information1", DbCoreShared.QaeModeEnum.LiveAssist)
                        sqlReader.Close()
                        sqlConnection.Close()
                        Return True
                    End If
                    ' A missing hour-start row still sets the output to QueryLog, so callers that
                    ' ignore the False result see QueryLog rather than a stale value.
                    returnHourMode = DbCoreShared.QaeModeEnum.QueryLog
                    sqlReader.Close()
                    sqlConnection.Close()
                    Return False
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            ' The error report turns the sequence base back into the local hour time, so the
            ' message names the hour. silentMode is passed to ReportError.
            ___BRDebug.ReportError($"opening a connection to the SQL database to read the log hour mode for hour '{LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).ToLocalTime}'", ex, silentMode)
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to read the log hour mode for hour reference '{LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).ToLocalTime}'", ex, silentMode)
            Return False
        End Try

    End Function

End Class
