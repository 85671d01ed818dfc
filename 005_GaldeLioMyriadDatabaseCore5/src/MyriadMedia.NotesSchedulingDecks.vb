' Persists a media item's notes and per-station scheduling restrictions, moves items between deck
' categories, builds recycle-folder paths and assembles auto-hook play lists. The two writers
' share one pattern: delete every existing row for the MediaId inside the caller's connection and
' transaction, then insert fresh rows with one parameterised command whose values are swapped per
' record. They report failure as False, so the caller decides whether to commit. AddItemToDeck
' reads an item with its full attributes, edits its category attributes in memory and saves it
' through WriteItem. CreateAutoHookList resolves start, separator and end items through
' ResolveActualMediaToPlay and places them around items picked from a hook list, either in order
' or by a seeded random draw.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Microsoft.SqlServer
Imports LinqToTwitter
Imports System.Data.SqlTypes
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.ExtensionMethods
Imports GaldeLio.MailIntegration5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5.Survivor
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.Common5.IO
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadMediaEngineCore5.MediaItem
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.Common5.DragDrop5
Imports GaldeLio.MyriadMediaEngineCore5.LUFS

Partial Public Class MyriadMedia
    Implements IMedia, ComponentModel.INotifyPropertyChanged

#Region " Media Items - Access/Write "


#Region "Notes"
    ''' <summary>
    ''' Writes all the notes for the MediaItem object using the supplied connection and transaction
    ''' </summary>
    ''' <param name="mediaItem"></param>
    ''' <param name="connection"></param>
    ''' <param name="transaction"></param>
    ''' <param name="silentmode"></param>
    ''' <returns></returns>
    Public Function WriteItemNotes(mediaItem As MediaItem, connection As SqlConnection, transaction As SqlTransaction, silentmode As Boolean) As Boolean
        ' The item is logged as "Nothing" when absent, but the With block below dereferences it,
        ' so callers must pass a real item.
        ___BRDebug.EnterMethod2(DebugMode.Maximum, "Item:" & If(mediaItem Is Nothing, "Nothing", mediaItem.MediaId))

        ' Replace-all strategy: deleting first means notes removed from the in-memory list also
        ' disappear from the database, and an item with zero notes ends with no rows.
        With mediaItem

            'wipe out the existing notes first
            Using command As New SqlCommand("DELETE FROM [MediaNotes] WHERE MediaId=@MediaId", connection, transaction)
                command.Parameters.Add("@MediaId", SqlDbType.Int).Value = .MediaId
                Try
                    ' On failure nothing is rolled back here; returning False leaves the shared
                    ' transaction for the caller to abandon.
                    DatabaseFn.ExecuteScalarRetry(command, 5, 10)
                Catch ex As Exception
                    ___BRDebug.ReportError($"removing any old Notes for Media item {.MediaId}", ex, silentmode)
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to delete from MediaNotes")
                    Return False
                End Try
            End Using

            ' When the list is empty only the delete runs, and the method still returns True.
            If .Notes.Count > 0 Then

                'Add the notes
                Dim query As XElement = <sql>
                                           INSERT INTO MediaNotes (MediaId,NoteType,StartDateTimeUtc,EndDateTimeUtc,StartTime,EndTime,Notes)
                                           VALUES(@MediaId,@NoteType,@StartDateTimeUtc,@EndDateTimeUtc,@StartTime,@EndTime,@Notes)
                                       </sql>

                ' The command and its parameters are built once with typed placeholders and reused
                ' for every note; only the values change inside the loop.
                Using command As New SqlCommand(query.Value.Trim, connection, transaction)

                    command.Parameters.Add("@MediaId", SqlDbType.Int).Value = .MediaId
                    command.Parameters.Add("@NoteType", SqlDbType.Int).Value = 0
                    ' Date and time parameters start as DBNull so their SQL types are fixed before
                    ' any note supplies a real value.
                    command.Parameters.Add("@StartDateTimeUtc", SqlDbType.DateTime).Value = DBNull.Value
                    command.Parameters.Add("@EndDateTimeUtc", SqlDbType.DateTime).Value = DBNull.Value
                    command.Parameters.Add("@StartTime", SqlDbType.Float).Value = DBNull.Value
                    command.Parameters.Add("@EndTime", SqlDbType.Float).Value = DBNull.Value
                    command.Parameters.Add("@Notes", SqlDbType.NVarChar).Value = ""

                    'each note
                    For Each note As MediaNote In .Notes
                        With note
                            command.Parameters("@NoteType").Value = note.NoteType
                            ' Dates are stored in UTC and only when the note has a date range;
                            ' otherwise both columns get NULL rather than a default date.
                            command.Parameters("@StartDateTimeUtc").Value = If(note.HasDateRange, note.StartDateTime.ToUniversalTime, CType(DBNull.Value, Object))
                            command.Parameters("@EndDateTimeUtc").Value = If(note.HasDateRange, note.EndDateTime.ToUniversalTime, CType(DBNull.Value, Object))
                            ' Time-of-day bounds go into Float columns and, like the dates, are
                            ' written only as a pair when HasTimeRange is set.
                            command.Parameters("@StartTime").Value = If(note.HasTimeRange, note.StartTime, CType(DBNull.Value, Object))
                            command.Parameters("@EndTime").Value = If(note.HasTimeRange, note.EndTime, CType(DBNull.Value, Object))
                            ' A Nothing note text becomes an empty string, so the Notes column
                            ' never receives a null from this path.
                            command.Parameters("@Notes").Value = If(note.Notes, "")
                        End With

                        Try
                            DatabaseFn.ExecuteNonQueryRetry(command, 5, 250)
                        Catch ex As Exception
                            ' The first failing insert stops the loop; notes already inserted in
                            ' this call stay pending in the caller's transaction.
                            ___BRDebug.ReportError($"adding the Note '{note.ToString}' to Media item {.MediaId}", ex, silentmode)
                            ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to insert into MediaNotes")
                            Return False
                        End Try
                    Next

                End Using
            End If
        End With
        ___BRDebug.ExitMethod2(DebugMode.Maximum, "")
        Return True

    End Function
#End Region

#Region "Media Scheduling"
#End Region

    ''' <summary>
    ''' Rewrites the MediaScheduling rows for one item inside an already open connection and
    ''' transaction. It fails fast without touching the database when the item, its scheduling
    ''' dictionary, the connection or the transaction is missing.
    ''' </summary>
    Friend Function WriteItemSchedulingInternal(mediaItem As MediaItem, cn As SqlConnection, tn As SqlTransaction, silentmode As Boolean) As Boolean

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        If mediaItem?.ItemScheduling Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No Media Item/Scheduling object")
            Return False
        End If

        ' Both are required because every command below is enlisted in this transaction.
        If cn Is Nothing OrElse tn Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "missing cn/tn")
            Return False
        End If

        With mediaItem  'mediaitem confirmed to be not nothing

            'wipe out existing records from mediascheduling for this mediaitem
            Dim query As String = "DELETE FROM MediaScheduling WHERE MediaId=@MediaId"
            ' The delete runs before the schedulable check, so an item whose type no longer uses
            ' scheduling still has its old rows cleared.
            Using command As New SqlCommand(query, cn, tn)
                command.Parameters.AddWithValue("@MediaId", .MediaId)
                Try
                    Dim rows As Integer = DatabaseFn.ExecuteNonQueryRetry(command, 5, 10)
                Catch ex As Exception
                    ___BRDebug.ReportError($"removing the existing Scheduling information for '{.Summary}'", ex, silentmode)
                    ' Unlike the insert failure further down, this path rolls back the caller's
                    ' transaction itself before returning False.
                    tn.Rollback()
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
                    Return False
                End Try
            End Using

            'if this item type doesn't use MediaScheduling then exit
            If Not mediaItem.IsItemTypeSchedulable Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Item Type does not have MediaScheduling")
                ' Returning True here counts as success: the old rows are gone and there is
                ' nothing to insert.
                Return True
            End If


            ___BRDebug.Append($"Trying to update Media Item Scheduling for '{.MediaId}'", DebugMode.Normal, DebugIndent.None)

            'insert records from mediascheduling for this mediaitem
            query =
"INSERT INTO [MediaScheduling]
            ([MediaId],[StationId],[SchedulingItemType],[NumericValue],[NumericIntValue1],[NumericIntValue2],[NumericIntValue3],[NumericIntValue4],[NumericIntValue5],[NumericIntValue6],[NumericIntValue7],[StringValue])
     VALUES
            (@MediaId, @StationId, @SchedulingItemType, @NumericValue, @NumericIntValue1, @NumericIntValue2, @NumericIntValue3, @NumericIntValue4, @NumericIntValue5, @NumericIntValue6, @NumericIntValue7, @StringValue)
"

            ' One command with twelve typed parameters is reused per station; the seven day slots
            ' are named @NumericIntValue1 to @NumericIntValue7 to match the column list.
            Using command As New SqlCommand(query, cn, tn)

                command.Parameters.Add("@MediaId", SqlDbType.Int).Value = .MediaId
                command.Parameters.Add("@StationId", SqlDbType.Int).Value = 0
                command.Parameters.Add("@SchedulingItemType", SqlDbType.Int).Value = 0
                command.Parameters.Add("@NumericValue", SqlDbType.Float).Value = 0
                For i As Integer = 1 To 7
                    command.Parameters.Add($"@NumericIntValue{i.ToInvariantString}", SqlDbType.Int).Value = 0
                Next
                command.Parameters.Add("@StringValue", SqlDbType.NVarChar).Value = ""

                Try
                    For Each ib As MediaItemScheduling In .ItemScheduling.Values
                        command.Parameters("@StationId").Value = ib.StationId

                        'media item scheduling can be inhibited or blank - we want to remember blanks because there is eventually a possible advertising control panel
                        'which will want to remember this until they want to delete it. If the inhibits are deleted then a blank will look different to a single entry.
                        If ib.SchedulingInhibited OrElse Not ib.CheckHourRestrictionsIsSetToDefaults Then
                            command.Parameters("@SchedulingItemType").Value = MediaItemScheduling.SchedulingItemTypeEnum.DayHourRestrictions
                            command.Parameters("@StringValue").Value = ""
                            ' NumericValue carries the inhibit flag as 1 or 0; it is boxed as
                            ' Object so both branches of If share a type.
                            command.Parameters("@NumericValue").Value = If(ib.SchedulingInhibited, 1, CType(0, Object))
                            For i As Integer = 1 To 7
                                ' Day slot i takes the packed restriction value for
                                ' DayHourRestrictions(i), so the restrictions object is read with
                                ' indexes 1 to 7, one per day.
                                command.Parameters($"@NumericIntValue{i.ToInvariantString}").Value = ib.DayHourRestrictions(i).GetDayHourRestrictionValue
                            Next
                            ' The try wraps the whole loop, so the first failing station ends the
                            ' method and later stations are not written.
                            Dim rows As Integer = DatabaseFn.ExecuteNonQueryRetry(command, 5, 250)
                        End If
                    Next
                Catch ex As Exception
                    ___BRDebug.ReportError($"adding the new Media Item Scheduling '{.Summary}' to the database", ex, silentmode)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to write (with exception)")
                    Return False
                End Try
            End Using
        End With

        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
        Return True

    End Function


#Region " Deck Organisation "

    ''' <summary>
    ''' Changes which deck categories an item belongs to for the station's attributes type, then
    ''' saves the whole item. A category number of 0 means remove all categories; otherwise the item
    ''' is added to, or moved into, the new category. Problems come back as a BooleanResult with a
    ''' user-facing message rather than an exception.
    ''' </summary>
    Public Function AddItemToDeck(mediaId As Integer, actualStationId As Integer, newCategoryNumber As Integer, action As AddItemToDeckActionEnum, moveFromCategoryNumber As Integer) As BooleanResult

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Categories are stored as attributes keyed by an attributes type id derived from the
        ' station, not by the raw station id.
        Dim attributesTypeId As Integer = _MyriadDatabase.GetStationAttributesId(actualStationId)

        ' Full attributes are needed so that the WriteItem call at the end writes back the
        ' complete category set.
        Dim mediaItem As MediaItem = ReadItem(mediaId, attributesTypeId, MediaItem.AdditionalInfoEnum.FullAttributes, False, True)

        If mediaItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Media item not found")
            Return New BooleanResult(False, "Item not found")
        End If

        With mediaItem

            ' The ingest category name is cleared before saving, so after any deck change it no
            ' longer applies.
            .IngestCategoryName = Nothing

            Dim currentCategories As List(Of Integer) = .GetAttributes(attributesTypeId, AttributeTypeInfo.AttributesTypeEnum.Categories)

            If newCategoryNumber = 0 Then

                'no category specified then removing from all categories
                If currentCategories.Count = 0 Then
                    ' Removing from all categories when there are none is reported as a failure,
                    ' not as a no-op success.
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Item already has no Categories")
                    Return New BooleanResult(False, "Item already has no categories")
                End If

                For Each catNumber As Integer In currentCategories
                    .RemoveAttribute(attributesTypeId, AttributeTypeInfo.AttributesTypeEnum.Categories, catNumber)
                Next

            Else

                If .HasAttribute(attributesTypeId, AttributeTypeInfo.AttributesTypeEnum.Categories, newCategoryNumber) Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Already in that category")
                    Return New BooleanResult(False, $"'{.ItemTitle}' is already in this category")
                End If

                If action = AddItemToDeckActionEnum.Add Then

                    ' An item may hold at most two categories; Add is refused at that limit, while
                    ' Move keeps the count unchanged by replacing one.
                    If currentCategories.Count = 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "Already assigned to 2 categories")
                        Return New BooleanResult(False, $"'{.ItemTitle}' is already assigned to 2 categories so cannot be added to this one as well")
                    End If

                    .AddAttribute(attributesTypeId, AttributeTypeInfo.AttributesTypeEnum.Categories, newCategoryNumber)

                Else

                    'move
                    If moveFromCategoryNumber > 0 Then

                        'try to find first one with the moveFromCategoryNumber as the value
                        Dim attributes As List(Of ItemAttribute) = .ItemAttributes.
                            Where(Function(a) (a.StationId = attributesTypeId) AndAlso (a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Categories) AndAlso (a.AttributeNumber = moveFromCategoryNumber)).
                            ToList

                        If attributes.Any Then
                            attributes.First.AttributeNumber = newCategoryNumber
                        Else
                            ' If the item is not in the source category, SetFirstAttribute is used
                            ' instead, the same as a move with no source given.
                            .SetFirstAttribute(attributesTypeId, AttributeTypeInfo.AttributesTypeEnum.Categories, newCategoryNumber)
                        End If
                    Else
                        .SetFirstAttribute(attributesTypeId, AttributeTypeInfo.AttributesTypeEnum.Categories, newCategoryNumber)

                    End If
                End If

            End If

            ' The edits so far are only in memory; nothing persists unless this write succeeds,
            ' and the metadata is also written to the media file.
            If Not WriteItem(mediaItem, MediaItem.AdditionalInfoEnum.FullAttributes, WriteMediaItemFlags.WriteMetadataToFile) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to write item")
                Return New BooleanResult(False, "Failed to write the changes to the database")
            End If

        End With

        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
        Return New BooleanResult(True)

    End Function

#End Region

    Private Function GetMediaItemRecyclePath(mediaId As Integer, localRecycleDate As Date, createPath As Boolean, silentMode As Boolean) As String

        Dim strBuildPath As New StringBuilder(GetMediaItemBasePath(mediaId, LocationTypeEnum.LocationTypeOriginals))

        strBuildPath.Append("\Recycle")
        strBuildPath.Append("\" & GetMediaItemFileTitle(mediaId))
        ' The timestamp uses hyphens instead of colons because colons are not allowed in Windows
        ' folder names; K appends the offset marker, which is "Z" for a UTC value, so recycles of
        ' the same item at different times get separate folders.
        strBuildPath.Append("\" & localRecycleDate.ToUniversalTime.ToString("yyyy-MM-ddTHH-mm-ssK"))

        If strBuildPath.ToString = "" Then Return ""

        If createPath Then

            Try
                ' CreateDirectory creates any missing parent folders and does nothing if the
                ' folder already exists.
                Directory.CreateDirectory(strBuildPath.ToString)
            Catch ex As Exception
                ___BRDebug.ReportError($"creating a folder to recycle media Id {mediaId} into ", ex, silentMode)
                Return ""
            End Try

        End If

        Return strBuildPath.ToString

    End Function

    ''' <summary>
    ''' Produces a play list: an optional resolved start item, the chosen hook items with an
    ''' optional separator between them, then an optional resolved end item. Returns Nothing only
    ''' when no hook list is supplied; missing params fall back to defaults.
    ''' </summary>
    Public Function CreateAutoHookList(hookMediaItems As MediaList, params As AutoHookParams, randomSeed As Double, testDateTimeUtc As Date?, silentMode As Boolean) As MediaList

        If params Is Nothing Then params = New AutoHookParams

        If hookMediaItems Is Nothing Then
            Return Nothing
        End If

        Dim x As Long = params.NumberItems
        ' x is the number of hook items to take. Asking for more than exist caps it at the list
        ' size, and at no more than 255. Example: NumberItems 10 with 4 hook items gives x = 4,
        ' while NumberItems 3 with 4 items leaves x = 3.
        If x > hookMediaItems.Items.Count Then x = Math.Min(255, hookMediaItems.Items.Count)

        Dim itemsToAdd As New MediaList
        With itemsToAdd

            If params.StartMediaId > 0 Then
                Dim startMediaItem As MediaItem = ReadItem(params.StartMediaId, silentMode)
                If startMediaItem IsNot Nothing Then
                    ' The start item is resolved for the test time if given, so a container item
                    ' can expand into several list items.
                    Dim resolved As ResolveActualMediaToPlayResults = ResolveActualMediaToPlay(startMediaItem, testDateTimeUtc, 0)
                    If resolved.ItemsList IsNot Nothing Then
                        For Each mli As MediaListItem In resolved.ItemsList.Items
                            .AddItem(mli)
                        Next
                    ElseIf resolved.ItemToPlay IsNot Nothing Then
                        ' A single resolved item, or the unresolved start item when resolution
                        ' gives neither, is added as a LiveBroadcast entry.
                        .AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.LiveBroadcast, resolved.ItemToPlay))
                    Else
                        .AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.LiveBroadcast, startMediaItem))
                    End If
                End If
            End If

            Dim separatorResolved As ResolveActualMediaToPlayResults
            If params.SeparatorMediaId > 0 Then
                ' The separator is resolved once and reused between every pair of hook items.
                separatorResolved = ResolveActualMediaToPlay(ReadItem(params.SeparatorMediaId, silentMode), testDateTimeUtc, 0)
            End If

            ' SelectionMode is treated as bit flags: the Next bit picks sequential mode, and the
            ' NextReverse bit is tested separately inside it.
            If (params.SelectionMode And AutoHookParams.SelectionModeEnum.Next) = AutoHookParams.SelectionModeEnum.Next Then

                Dim reverse As Boolean = (params.SelectionMode And AutoHookParams.SelectionModeEnum.NextReverse) = AutoHookParams.SelectionModeEnum.NextReverse

                'start from beginning and work down the list
                For i As Long = 0 To x - 1
                    ' In reverse the first x items are walked backwards. Example: x = 3 gives
                    ' indexes 2, 1, 0, so the tail of the list is not used.
                    Dim ii As Object = IIf(reverse, x - 1 - i, i)
                    With hookMediaItems.Items(ii) 'was I

                        If .MediaItem IsNot Nothing AndAlso .MediaItem.MediaId > 0 Then

                            ' Separators go before every loop position after the first, giving
                            ' separator, item, separator, item with none leading.
                            If i > 0 Then
                                If separatorResolved.ItemsList IsNot Nothing Then
                                    For Each mli As MediaListItem In separatorResolved.ItemsList.Items
                                        itemsToAdd.AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.EngineGenerated, mli.MediaItem))
                                    Next
                                ElseIf separatorResolved.ItemToPlay IsNot Nothing Then
                                    itemsToAdd.AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.EngineGenerated, separatorResolved.ItemToPlay))
                                End If
                            End If
                            ' Hook items are tagged Imported and keep their log reference;
                            ' separator items are tagged EngineGenerated.
                            itemsToAdd.AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.Imported, .MediaItem, .LogReference))

                        End If
                    End With
                Next

            Else

                'randomise from the list
                Dim pool As String = ""

                For i As Integer = 1 To Math.Min(255, hookMediaItems.Items.Count)
                    pool &= Chr(i)
                Next

                ' Calling Rnd with a negative argument before Randomize with the seed makes the
                ' random sequence repeatable, so the same seed picks the same items.
                Rnd(-1)
                Randomize(randomSeed)

                Dim selectedIndexes As New List(Of Integer)
                'removing
                For i As Long = 0 To x - 1
                    ' Picks a 1-based position in the remaining pool. Example: with 4 characters
                    ' left and Rnd() = 0.6, Floor(4 * 0.6) + 1 = 3, so hook index Asc(char) - 1 =
                    ' 2 is chosen and the pool shrinks to 3 characters.
                    Dim iPos As Integer = CInt(Math.Floor((pool.Length - 1 + 1) * Rnd())) + 1
                    selectedIndexes.Add(Asc(Mid(pool, iPos)) - 1)
                    pool = Left(pool, iPos - 1) & Mid(pool, iPos + 1)
                Next
                ' Sorting restores the hook list's original order, so randomness decides which
                ' items play but not their order.
                selectedIndexes.Sort()
                For i As Integer = 0 To selectedIndexes.Count - 1
                    With hookMediaItems.Items(selectedIndexes(i))

                        If .MediaItem IsNot Nothing AndAlso .MediaItem.MediaId > 0 Then

                            ' Separator placement matches sequential mode: before every chosen
                            ' item except the first.
                            If i > 0 Then
                                If separatorResolved.ItemsList IsNot Nothing Then
                                    For Each mli As MediaListItem In separatorResolved.ItemsList.Items
                                        itemsToAdd.AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.EngineGenerated, mli.MediaItem))
                                    Next
                                ElseIf separatorResolved.ItemToPlay IsNot Nothing Then
                                    itemsToAdd.AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.EngineGenerated, separatorResolved.ItemToPlay))
                                End If
                            End If
                            itemsToAdd.AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.Imported, .MediaItem, .LogReference))
                        End If
                    End With
                Next

            End If


            ' The end item is resolved and added the same way as the start item, after all hook
            ' items and without a separator before it.
            If params.EndMediaId > 0 Then
                Dim endMediaItem As MediaItem = ReadItem(params.EndMediaId, silentMode)
                If endMediaItem IsNot Nothing Then
                    Dim resolved As ResolveActualMediaToPlayResults = ResolveActualMediaToPlay(endMediaItem, testDateTimeUtc, 0)
                    If resolved.ItemsList IsNot Nothing Then
                        For Each mli As MediaListItem In resolved.ItemsList.Items
                            .AddItem(mli)
                        Next
                    ElseIf resolved.ItemToPlay IsNot Nothing Then
                        .AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.LiveBroadcast, resolved.ItemToPlay))
                    Else
                        .AddItem(New MediaListItem(MediaListItem.ListItemTypeEnum.LiveBroadcast, endMediaItem))
                    End If
                End If
            End If

        End With

        Return itemsToAdd

    End Function


#End Region '---------------------------------------------------------------------------------------------------------


#Region "SharePoint"


#End Region


End Class
