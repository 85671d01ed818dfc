Imports System.Data.SqlClient
Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Directory5

Imports Newtonsoft.Json

Partial Public Class MyriadMedia
    Implements IMedia, System.ComponentModel.INotifyPropertyChanged

#Region "Write Item"

    ''' <summary>
    ''' Saves one media item and its related rows inside one transaction and returns True on
    ''' success. It returns False, with no commit, when the item is Nothing, its MediaId is
    ''' rejected, or any step that rolls back fails. A preview listener that cancels also gets True.
    ''' Each child table is written only when its additionalInfo flag is set. The MediaArtists and
    ''' MediaInfos rows are always rewritten.
    ''' </summary>
    Public Function WriteItem(mediaItem As MediaItem,
                              Optional additionalInfo As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.None,
                              Optional flags As WriteMediaItemFlags = WriteMediaItemFlags.WriteMetadataToFile) As Boolean Implements IMedia.WriteItem
        Const ThisMethodName = NameOf(MyriadMedia) & "." & NameOf(WriteItem)
        Dim debugParams = If(mediaItem Is Nothing, "<No MediaItem>", mediaItem.ToString)

        _DebugStream.EnterMethod(ThisMethodName, debugParams)
        If mediaItem Is Nothing OrElse Not IsMediaIdValid(mediaItem.MediaId) Then
            _DebugStream.ExitMethod(ThisMethodName, "No mediaItem Or ID Not valid")
            Return False
        End If

        ' Listeners can cancel the write before anything is changed on the item or in the
        ' database.
        Dim actionEventArgs As New MyriadMediaPreviewActionEventArgs(MyriadMediaEventArgsBase.ActionFlags.WriteMediaItem) With {.MediaId = mediaItem.MediaId, .ParamObject = mediaItem}
        RaiseEvent PreviewActionEvent(Me, actionEventArgs)
        If actionEventArgs.Cancel Then
            If (flags And WriteMediaItemFlags.InhibitWriteHistory) = 0 Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Written, mediaItem.MediaId, "", "Cancelled", EventItem.DirectoryEventStatusEnum.Failed)
            End If
            _DebugStream.ExitMethod(ThisMethodName, "Cancelled")
            ' A cancelled write returns True. It is logged as a failed Written event unless
            ' InhibitWriteHistory is set.
            Return True
        End If
        ' Silent mode is passed on to every error report below.
        Dim silent As Boolean = (flags And WriteMediaItemFlags.SilentMode) <> 0

        Dim item As MediaItem = mediaItem
        ' A Guid is assigned before the write, so one that is stored (only when additionalInfo is
        ' All) is never empty.
        If item.Guid.Equals(Guid.Empty) Then item.Guid = Guid.NewGuid

        ' When GetFirstAttribute returns 0 for station-0 categories, the category is taken from
        ' IngestCategoryName if one is set.
        If item.GetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category) = 0 And item.IngestCategoryName > "" Then
            Dim category = _MyriadDatabase.FindAttributeByDescription(item.IngestCategoryName, 0, item.ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, True)
            If category IsNot Nothing Then
                ' The category is added at station 0, index 1. It reaches the database only when
                ' the Attributes flag is set.
                Dim categoryAttribute = New ItemAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, 1, category.AttributeNumber)
                item.ItemAttributes.Add(categoryAttribute)
            End If
        End If

        ' A suggested external reference is filled in only for a blank one, and only when the
        ' setting is on.
        If _MyriadDatabase.DatabaseSettings.Media.NewItemsAutoSetExtRef AndAlso String.IsNullOrWhiteSpace(item.ExternalReference) Then
            item.ExternalReference = _MyriadDatabase.Media.GetSuggestedUniqueExternalReference(mediaItem)
        End If

        ' A reference is trimmed whether it came from the caller or was just suggested.
        If item.ExternalReference > "" Then item.ExternalReference = item.ExternalReference.Trim

        'remove any old info 
        CacheAdd(mediaItem, -1)
        ' The revision is raised on the item before the write. The raised value stays on the item
        ' even if the write fails, and it is stored only when additionalInfo is All.
        item.Revision += 1

        ' CreatedDateTime is set only once, on the first save.
        If Not item.CreatedDateTime.HasValue Then item.CreatedDateTime = Date.Now
        ' InhibitAutoUpdateLastModified only keeps an existing value. A missing value is always
        ' filled in.
        If (Not item.LastModifiedDateTime.HasValue) OrElse (flags And WriteMediaItemFlags.InhibitAutoUpdateLastModified) = 0 Then item.LastModifiedDateTime = Date.Now
        Try
            ' Every command below joins this transaction. Each failure path rolls back before
            ' returning False, so no partial save is committed.
            Using dbConnection = _MyriadDatabase.GetNewDbConnection(False)
                Using dbTransaction = dbConnection.BeginTransaction

                    If Not String.IsNullOrWhiteSpace(item.ItemTitle) Then item.ItemTitle = item.ItemTitle.Trim
                    ' VB string comparison treats Nothing as "", so a missing title skips the
                    ' lookup and the item is stored with ItemTitleId 0.
                    If item.ItemTitle > "" Then

                        _DebugStream.Append($"Trying To update ItemTitle '{item.ItemTitle}'")
                        'update the ItemTitle name
                        Using titleLookupCommand = New SqlCommand("SELECT ItemTitleId,ItemTitle FROM [ItemTitles] WHERE ItemTitle=@ItemTitle", dbConnection, dbTransaction)
                            titleLookupCommand.Parameters.Add("@ItemTitle", SqlDbType.NVarChar).Value = StringLeft(item.ItemTitle, 250).Trim

                            Try
                                ' Each reader is closed before the next command runs. Without
                                ' MARS, a connection cannot execute another command while a reader
                                ' is open.
                                Dim reader = DatabaseFn.ExecuteReaderRetry(titleLookupCommand, 5, 250)
                                If reader.Read Then
                                    Dim titleValue = SafeItem(reader, "ItemTitle", "")
                                    item.ItemTitleId = SafeItem(Of Integer)(reader, "ItemTitleId", 0)
                                    reader.Close()
                                    If item.ItemTitleId > 0 And titleValue <> StringLeft(item.ItemTitle, 250).Trim Then
                                        _DebugStream.Append("Case Correcting ItemTitleId: " & item.ItemTitleId)
                                        ' A failed case correction is only reported. The existing
                                        ' ItemTitleId is still used and the save goes on.
                                        Try
                                            Using updateCommand = New SqlCommand("UPDATE ItemTitles SET ItemTitle=@ItemTitle WHERE ItemTitleID=@ItemTitleId", dbConnection, dbTransaction)
                                                updateCommand.Parameters.AddWithValue("@ItemTitle", StringLeft(item.ItemTitle, 250).Trim)
                                                updateCommand.Parameters.AddWithValue("@ItemTitleId", item.ItemTitleId)
                                                DatabaseFn.ExecuteNonQueryRetry(updateCommand, 5, 250)
                                            End Using
                                        Catch ex As Exception
                                            _DebugStream.ReportError($"updating the Case for ItemTitleId {item.ItemTitleId}", ex, True)
                                        End Try
                                    End If
                                Else
                                    reader.Close()
                                    Dim insertCommandText As XElement = <sql>
                                                                BEGIN
                                                                    INSERT INTO [ItemTitles] (ItemTitle)
                                                                    VALUES (@ItemTitle)
                                                                    SELECT CAST(SCOPE_IDENTITY() AS int)
                                                                END
                                                            </sql>

                                    ' SCOPE_IDENTITY returns the identity created in this batch,
                                    ' which becomes the item's new ItemTitleId.
                                    Using insertCommand = New SqlCommand(insertCommandText.Value, dbConnection, dbTransaction)
                                        ' The stored title is cut to 250 characters, then trimmed.
                                        insertCommand.Parameters.Add("@ItemTitle", SqlDbType.NVarChar).Value = StringLeft(item.ItemTitle, 250).Trim

                                        Dim newItemTitleId As Integer = DatabaseFn.ExecuteScalarRetry(insertCommand, 5, 10)
                                        ' A result of 0 is treated as a failed insert, and the
                                        ' whole write is rolled back.
                                        If newItemTitleId = 0 Then
                                            _DebugStream.Append("failed To insert title somehow")
                                            _DebugStream.ReportError($"adding the New Title {item.ItemTitle} To the database", Nothing, silent)
                                            dbTransaction.Rollback()
                                            _DebugStream.ExitMethod(ThisMethodName, "Failed To add title")
                                            Return False
                                        End If
                                        item.ItemTitleId = newItemTitleId
                                    End Using
                                End If
                            Catch ex As Exception
                                dbTransaction.Rollback()
                                _DebugStream.ReportError($"checking/creating the Title {item.ItemTitle} in the database", ex, silent)
                                _DebugStream.ExitMethod(ThisMethodName, "failed To check/create ItemTitle")
                                Return False
                            End Try
                        End Using
                    Else
                        ' No title means no ItemTitles row. The Media row gets ItemTitleId 0.
                        item.ItemTitleId = 0
                    End If

                    If item.AlbumTitle > "" Then
                        _DebugStream.Append($"Trying To update Album '{item.AlbumTitle}'")
                        Using lookupCommand = New SqlCommand("SELECT AlbumId,AlbumTitle FROM [Albums] WHERE AlbumTitle = @AlbumTitle", dbConnection, dbTransaction)
                            lookupCommand.Parameters.Add("@AlbumTitle", SqlDbType.NVarChar).Value = item.AlbumTitle

                            Try
                                Dim lookupReader = DatabaseFn.ExecuteReaderRetry(lookupCommand, 5, 250)
                                If lookupReader.Read Then
                                    Dim albumTitleValue = SafeItem(lookupReader, "AlbumTitle", "")
                                    item.AlbumId = SafeItem(Of Integer)(lookupReader, "AlbumId", 0)
                                    lookupReader.Close()
                                    If item.AlbumId > 0 And albumTitleValue <> item.AlbumTitle Then
                                        _DebugStream.Append("Case Correcting AlbumId: " & item.AlbumId)
                                        Try
                                            Using updateCommand = New SqlCommand("UPDATE Albums SET AlbumTitle=@AlbumTitle WHERE AlbumID=@AlbumId", dbConnection, dbTransaction)
                                                updateCommand.Parameters.AddWithValue("@AlbumTitle", item.AlbumTitle)
                                                updateCommand.Parameters.AddWithValue("@AlbumId", item.AlbumId)
                                                DatabaseFn.ExecuteNonQueryRetry(updateCommand, 5, 250)
                                            End Using
                                        Catch ex As Exception
                                            _DebugStream.ReportError($"updating the Case for Album {item.AlbumId}", ex, True)
                                        End Try
                                    End If
                                Else
                                    lookupReader.Close()
                                    Dim insertCommandText As XElement = <sql>
                                                                BEGIN 
                                                                    INSERT INTO [Albums] (AlbumTitle)
                                                                    VALUES (@AlbumTitle)
                                                                    SELECT CAST(SCOPE_IDENTITY() AS int)
                                                                END
                                                            </sql>
                                    Using insertCommand = New SqlCommand(insertCommandText.Value, dbConnection, dbTransaction)
                                        insertCommand.Parameters.Add("@AlbumTitle", SqlDbType.NVarChar).Value = StringLeft(item.AlbumTitle, 250).Trim

                                        Dim newItemAlbumId As Integer = DatabaseFn.ExecuteScalarRetry(insertCommand, 5, 10)
                                        If newItemAlbumId = 0 Then
                                            _DebugStream.Append("failed To insert album somehow")
                                            _DebugStream.ReportError($"adding the New Album {item.AlbumTitle} To the database", Nothing, silent)
                                            dbTransaction.Rollback()
                                            _DebugStream.ExitMethod(ThisMethodName, "Failed To add album")
                                            Return False
                                        End If
                                        item.AlbumId = newItemAlbumId
                                    End Using
                                End If
                            Catch ex As Exception
                                dbTransaction.Rollback()
                                _DebugStream.ReportError($"checking/creating for the Album {item.AlbumTitle} in the database", ex, silent)
                                _DebugStream.ExitMethod(ThisMethodName, "failed To check/create AlbumTitle")
                                Return False
                            End Try
                        End Using
                    Else
                        ' No album title means AlbumId 0. It only reaches the Media row when the
                        ' AlbumId flag is set.
                        item.AlbumId = 0
                    End If

                    If item.Artists.Count > 0 Then
                        ' The lookup, update and insert commands are built once and reused for
                        ' every artist. Only the parameter values change on each pass.
                        Dim lookupArtistCommand = New SqlCommand("SELECT ArtistId,ArtistName,Verified FROM [Artists] WHERE ArtistName=@ArtistName", dbConnection, dbTransaction)
                        lookupArtistCommand.Parameters.AddWithValue("@ArtistName", "")
                        Dim updateArtistCommand = New SqlCommand("UPDATE Artists SET ArtistName=@ArtistName,Verified=@Verified WHERE ArtistID=@ArtistId", dbConnection, dbTransaction)
                        updateArtistCommand.Parameters.AddWithValue("@ArtistName", "")
                        updateArtistCommand.Parameters.AddWithValue("@ArtistId", 0)
                        updateArtistCommand.Parameters.AddWithValue("@Verified", DBNull.Value)
                        Dim insertArtistCommandText As XElement = <sql>
                                                        BEGIN
                                                            INSERT INTO [Artists] (ArtistName,Verified)
                                                            VALUES (@ArtistName,@Verified)
                                                            SELECT CAST(SCOPE_IDENTITY() AS int)
                                                        END
                                                    </sql>
                        Dim insertArtist = New SqlCommand(insertArtistCommandText.Value, dbConnection, dbTransaction)
                        insertArtist.Parameters.AddWithValue("@ArtistName", "")
                        insertArtist.Parameters.Add("@Verified", SqlDbType.Int).Value = DBNull.Value

                        For itemIndex = 1 To item.Artists.Count
                            Dim artist = item.Artists.Item(itemIndex - 1)
                            ' Artists with blank names are neither looked up nor inserted. They
                            ' keep whatever ArtistId they already had, and that id decides below
                            ' whether they are linked.
                            If Not String.IsNullOrWhiteSpace(artist.ArtistName) Then
                                _DebugStream.Append($"Trying To update Artist '{artist.ArtistName}'")
                                Try
                                    lookupArtistCommand.Parameters("@ArtistName").Value = artist.ArtistName.Trim
                                    Dim lookupReader = DatabaseFn.ExecuteReaderRetry(lookupArtistCommand, 5, 250)
                                    If lookupReader.Read Then
                                        Dim valueName = SafeItem(lookupReader, "ArtistName", "")
                                        artist.ArtistId = SafeItem(Of Integer)(lookupReader, "ArtistId", 0)
                                        Dim verifiedRequiresUpdate = False
                                        ' The item's Verified value always wins. A stored value is
                                        ' updated when it differs, a stored value is cleared to
                                        ' NULL when the item has none, and a stored NULL is set
                                        ' when the item has a value.
                                        If SafeItem(lookupReader, "Verified", CStr(Nothing)) IsNot Nothing Then
                                            If Not artist.Verified.HasValue Then
                                                verifiedRequiresUpdate = True
                                            Else
                                                Dim valueVerified = SafeItem(Of Integer)(lookupReader, "Verified", 0)
                                                verifiedRequiresUpdate = (valueVerified <> artist.Verified)
                                            End If
                                        Else
                                            verifiedRequiresUpdate = artist.Verified.HasValue
                                        End If
                                        lookupReader.Close()
                                        ' One UPDATE writes both the trimmed name and Verified,
                                        ' whichever of the two differed.
                                        If artist.ArtistId > 0 And (valueName <> artist.ArtistName Or verifiedRequiresUpdate) Then
                                            _DebugStream.Append("Case Correcting ArtistId: " & artist.ArtistId & " or marking as verified")
                                            Try
                                                updateArtistCommand.Parameters("@ArtistId").Value = artist.ArtistId
                                                updateArtistCommand.Parameters("@ArtistName").Value = artist.ArtistName.Trim
                                                updateArtistCommand.Parameters("@Verified").Value = If(artist.Verified.HasValue, artist.Verified, DBNull.Value)
                                                DatabaseFn.ExecuteNonQueryRetry(updateArtistCommand, 5, 250)
                                            Catch ex As Exception
                                                _DebugStream.ReportError($"updating the Case for ArtistId {artist.ArtistId}", ex, True)
                                            End Try
                                        End If
                                    Else
                                        lookupReader.Close()
                                        insertArtist.Parameters("@ArtistName").Value = StringLeft(artist.ArtistName, 250).Trim
                                        insertArtist.Parameters("@Verified").Value = If(artist.Verified.HasValue, artist.Verified, DBNull.Value)
                                        Dim newArtistId As Integer = DatabaseFn.ExecuteScalarRetry(insertArtist, 5, 10)
                                        ' A new artist id of 0 aborts and rolls back the whole
                                        ' write, the same rule as for titles and albums.
                                        If newArtistId = 0 Then
                                            _DebugStream.Append("failed To insert artist somehow")
                                            _DebugStream.ReportError($"adding the New artist {artist.ArtistName} To the database", Nothing, silent)
                                            dbTransaction.Rollback()
                                            _DebugStream.ExitMethod(ThisMethodName, "Failed To add artist")
                                            Return False
                                        End If
                                        artist.ArtistId = newArtistId
                                    End If
                                Catch ex As Exception
                                    dbTransaction.Rollback()
                                    _DebugStream.ReportError($"checking/creating the artist {artist.ArtistName} in the database", ex, silent)
                                    _DebugStream.ExitMethod(ThisMethodName, "failed To check/create ArtistName")
                                    Return False
                                End Try
                            End If
                            artist = Nothing
                        Next
                        lookupArtistCommand.Dispose()
                        updateArtistCommand.Dispose()
                        insertArtist.Dispose()
                    End If

                    Dim commandSetParameters = _UpdateCmdSetParams
                    ' The UPDATE always sets the core columns. The optional columns appended below
                    ' are written only when their flag is set, and the others keep their stored
                    ' values.
                    Dim updateCommandText As XElement = <sql>
                                            UPDATE [Media] 
                                            SET [ExternalReference]=@ExternalReference,ItemTitleId=@ItemTitleId,ItemDescription=@ItemDescription,DisplayAs=@DisplayAs,DisplayBy=@DisplayBy
                                            ,ItemType=@ItemType,IsSweeper=@IsSweeper,[Location]=@Location,ContentType=@ContentType
                                            ,CreatedDateUtc=@CreatedDateUtc,LastModifiedDateUtc=@LastModifiedDateUtc
                                            ,[ItemStatus]=@ItemStatus,ItemStatusReference=@ItemStatusReference
                                            ,StartDateUtc=@StartDateUtc,EndDateUtc=@EndDateUtc,[Length]=@Length
                                            ,MediaStart=@MediaStart,IntroStart=@IntroStart,IntroMiddle=@IntroMiddle,IntroEnd=@IntroEnd,HookStart=@HookStart,HookEnd=@HookEnd,Loops=@Loops,ExtroStart=@ExtroStart,MediaEnd=@MediaEnd, TimeStretchOption=@TimeStretchOption
                                            ,MediaStartMediaId=@MediaStartMediaId,IntroStartMediaId=@IntroStartMediaId,IntroMiddleMediaId=@IntroMiddleMediaId,IntroEndMediaId=@IntroEndMediaId,HookStartMediaId=@HookStartMediaId,HookEndMediaId=@HookEndMediaId,ExtroStartMediaId=@ExtroStartMediaId,MediaEndMediaId=@MediaEndMediaId
                                            ,OutCue=@OutCue,Ending=@Ending
                                            ,BackColor=@BackColor,TextColor=@TextColor
                                            ,BoundItemMediaId=@BoundItemMediaId, BoundItemPosition=@BoundItemPosition
                                        </sql>
                    Dim updateCommandSB As New StringBuilder(updateCommandText.Value)
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.FirstReleaseYear) <> 0 Then
                        updateCommandSB.Append(", FirstReleaseYear =@FirstReleaseYear")
                    End If
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.Album) <> 0 Then
                        updateCommandSB.Append(", AlbumId =@AlbumId")
                    End If
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.AllDates) <> 0 Then
                        updateCommandSB.Append(", DeleteDateUtc =@DeleteDateUtc")
                    End If
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.OriginalMediaLocation) <> 0 Then
                        updateCommandSB.Append(", OriginalMediaLocation =@OriginalMediaLocation")
                    End If
                    ' Revision and Guid are written only when additionalInfo equals Full exactly,
                    ' not merely when it includes other flags.
                    If additionalInfo = MediaItem.AdditionalInfoEnum.Full Then
                        updateCommandSB.Append(", Revision =@Revision")
                        updateCommandSB.Append(", [Guid]=@Guid")
                    End If
                    updateCommandSB.Append(" WHERE [MediaId]=@MediaId")

                    Using command = New SqlCommand(updateCommandSB.ToString, dbConnection, dbTransaction)
                        ' The last argument False sets parameters for the UPDATE form of the
                        ' statement.
                        commandSetParameters(mediaItem, command, additionalInfo, False)
                        Dim rowsAffected As Integer
                        Try
                            rowsAffected = DatabaseFn.ExecuteNonQueryRetry(command, 5, 250)
                            ' No row matched this MediaId, so the row is inserted with the
                            ' caller's MediaId rather than a generated one.
                            If rowsAffected = 0 Then
                                _DebugStream.Append("No UPDATE, so INSERTing")
                                'Was no existing item to update so do an insert instead
                                Dim insertCommandSB As New StringBuilder("INSERT INTO [Media](")
                                insertCommandSB.Append("MediaId, ExternalReference,ContentType, itemType, IsSweeper, ItemTitleId, ItemDescription, DisplayAs, DisplayBy, [Location]")
                                insertCommandSB.Append(", CreatedDateUtc, LastModifiedDateUtc")
                                insertCommandSB.Append(", [ItemStatus], ItemStatusReference")
                                insertCommandSB.Append(", StartDateUtc, EndDateUtc, [Length]")
                                insertCommandSB.Append(", MediaStart, IntroStart, IntroMiddle, IntroEnd, HookStart, HookEnd, Loops, ExtroStart, MediaEnd,TimeStretchOption")
                                insertCommandSB.Append(", MediaStartMediaId, IntroStartMediaId, IntroMiddleMediaId, IntroEndMediaId, HookStartMediaId, HookEndMediaId, ExtroStartMediaId, MediaEndMediaId")
                                insertCommandSB.Append(", OutCue, Ending, BackColor, TextColor, BoundItemMediaId, BoundItemPosition")
                                ' The optional columns here must be added under the same
                                ' conditions and in the same order as the values below, or the
                                ' values land in the wrong columns.
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.FirstReleaseYear) <> 0 Then
                                    insertCommandSB.Append(", FirstReleaseYear")
                                End If
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.Album) <> 0 Then
                                    insertCommandSB.Append(", AlbumId")
                                End If
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.AllDates) <> 0 Then
                                    insertCommandSB.Append(", DeleteDateUtc")
                                End If
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.OriginalMediaLocation) <> 0 Then
                                    insertCommandSB.Append(", OriginalMediaLocation")
                                End If
                                If additionalInfo = MediaItem.AdditionalInfoEnum.Full Then
                                    insertCommandSB.Append(", Revision")
                                    insertCommandSB.Append(", [Guid]")
                                End If
                                insertCommandSB.Append(")")
                                insertCommandSB.Append("VALUES(")
                                insertCommandSB.Append("@MediaId,@ExternalReference,@ContentType,@ItemType,@IsSweeper,@ItemTitleId,@ItemDescription,@DisplayAs,@DisplayBy,@Location")
                                insertCommandSB.Append(",@CreatedDateUtc,@LastModifiedDateUtc")
                                insertCommandSB.Append(",@ItemStatus,@ItemStatusReference")
                                insertCommandSB.Append(",@StartDateUtc,@EndDateUtc,@Length")
                                insertCommandSB.Append(",@MediaStart,@IntroStart,@IntroMiddle,@IntroEnd,@HookStart,@HookEnd,@Loops,@ExtroStart,@MediaEnd,@TimeStretchOption")
                                insertCommandSB.Append(",@MediaStartMediaId,@IntroStartMediaId,@IntroMiddleMediaId,@IntroEndMediaId,@HookStartMediaId,@HookEndMediaId,@ExtroStartMediaId,@MediaEndMediaId")
                                insertCommandSB.Append(",@OutCue,@Ending,@BackColor,@TextColor, @BoundItemMediaId,@BoundItemPosition")
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.FirstReleaseYear) <> 0 Then
                                    insertCommandSB.Append(",@FirstReleaseYear")
                                End If
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.Album) <> 0 Then
                                    insertCommandSB.Append(",@AlbumId")
                                End If
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.AllDates) <> 0 Then
                                    insertCommandSB.Append(",@DeleteDateUtc")
                                End If
                                If (additionalInfo And MediaItem.AdditionalInfoEnum.OriginalMediaLocation) <> 0 Then
                                    insertCommandSB.Append(",@OriginalMediaLocation")
                                End If
                                If additionalInfo = MediaItem.AdditionalInfoEnum.Full Then
                                    insertCommandSB.Append(",@Revision")
                                    insertCommandSB.Append(",@Guid")
                                End If
                                insertCommandSB.Append(")")
                                Using insertCommand = New SqlCommand(insertCommandSB.ToString, dbConnection, dbTransaction)
                                    ' The last argument True sets parameters for the INSERT form
                                    ' of the statement.
                                    commandSetParameters(mediaItem, insertCommand, additionalInfo, True)
                                    rowsAffected = DatabaseFn.ExecuteNonQueryRetry(insertCommand, 5, 250)
                                    _DebugStream.Append(rowsAffected & " INSERTed")
                                End Using
                            Else
                                _DebugStream.Append("Value UPDATEd")
                            End If
                        Catch ex As Exception
                            dbTransaction.Rollback()
                            _DebugStream.ReportError($"writing a media item To the Database {mediaItem.MediaId}", ex, silent)
                            _DebugStream.ExitMethod(ThisMethodName, "failed To write mediaItem")
                            Return False
                        End Try

                    End Using

                    'artists
                    Dim deleteExistingArtistsMediaSqlText As XElement = <sql>
                                                                            DELETE FROM MediaArtists WHERE MediaId=@MediaId
                                                                        </sql>
                    ' The artist links are replaced as a whole set. They are deleted first and
                    ' then the current list is reinserted.
                    Using deleteArtistNameMediaCommand = New SqlCommand(deleteExistingArtistsMediaSqlText.Value, dbConnection, dbTransaction)
                        deleteArtistNameMediaCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                        Try
                            DatabaseFn.ExecuteScalarRetry(deleteArtistNameMediaCommand, 5, 10)
                        Catch ex As Exception
                            dbTransaction.Rollback()
                            _DebugStream.ReportError($"removing any old Artists Names For Media item {item.MediaId}", ex, silent)
                            _DebugStream.ExitMethod(ThisMethodName, "failed To delete from MediaArtists")
                            Return False
                        End Try
                    End Using
                    Dim insertArtistText As XElement = <sql>
                                                            INSERT INTO MediaArtists 
                                                            (MediaId,ArtistId,ArtistIndex)
                                                            VALUES(@MediaId,@ArtistId,@ArtistIndex)
                                                        </sql>
                    Using artistCmd = New SqlCommand(insertArtistText.Value, dbConnection, dbTransaction)
                        artistCmd.Parameters.Add("@MediaId", SqlDbType.Int).Value = 0
                        artistCmd.Parameters.Add("@ArtistId", SqlDbType.Int).Value = 0
                        artistCmd.Parameters.Add("@ArtistIndex", SqlDbType.SmallInt).Value = 0

                        ' ArtistIndex is the 1-based position in item.Artists, and artists with
                        ' ArtistId 0 are skipped, which leaves gaps. For example, A (id 5), a
                        ' blank artist (id 0) and C (id 9) give rows (5,1) and (9,3).
                        For itemIndex = 1 To item.Artists.Count
                            If item.Artists.Item(itemIndex - 1).ArtistId = 0 Then Continue For
                            artistCmd.Parameters("@MediaId").Value = item.MediaId
                            artistCmd.Parameters("@ArtistId").Value = item.Artists.Item(itemIndex - 1).ArtistId
                            artistCmd.Parameters("@ArtistIndex").Value = itemIndex
                            Try
                                DatabaseFn.ExecuteNonQueryRetry(artistCmd, 5, 250)
                            Catch ex As Exception
                                dbTransaction.Rollback()
                                _DebugStream.ReportError($"adding the Artist '{item.ItemSubTitle}' to Media item {item.MediaId}", ex, silent)
                                _DebugStream.ExitMethod(ThisMethodName, "failed to insert into MediaArtists")
                                Return False
                            End Try
                        Next
                    End Using
                    ' Infos are always cleared, whatever the additionalInfo flags, and rebuilt
                    ' only from the data below.
                    Dim deleteInfoSqlText = "DELETE FROM [MediaInfos] WHERE MediaId=@MediaId"
                    Using deleteCommand = New SqlCommand(deleteInfoSqlText, dbConnection, dbTransaction)
                        deleteCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                        Try
                            DatabaseFn.ExecuteScalarRetry(deleteCommand, 5, 10)
                        Catch ex As Exception
                            dbTransaction.Rollback()
                            _DebugStream.ReportError($"removing any old Infos for Media item {item.MediaId}", ex, silent)
                            _DebugStream.ExitMethod(ThisMethodName, "failed to delete from MediaInfos")
                            Return False
                        End Try
                    End Using
                    'So we can insert as a batch collect all the infos together and insert as squence at the end
                    Dim mediaItemInfos As New List(Of MediaItemInfo)
                    'general infos
                    Select Case item.ContentType
                        ' Only media list items store related items, and only Command
                        ' items store CommandText. For any other content type, previously stored
                        ' infos of these kinds are simply removed.
                        Case MediaItem.ContentTypesEnum.MediaListAll, MediaItem.ContentTypesEnum.MediaListRotate, MediaItem.ContentTypesEnum.MediaListRandom
                            For itemIndex = 0 To item.RelatedMediaItems.Count - 1
                                Dim relatedItem = item.RelatedMediaItems.Item(itemIndex)
                                ' InfoIndex is the 0-based position in RelatedMediaItems. The
                                ' related item's MediaId goes in Value.
                                Dim mItemInfo = New MediaItemInfo(MediaItemInfo.InfoTypeEnum.MediaListMember, itemIndex, relatedItem.MediaId)
                                ' Exactly the entry at SelectedRelatedMediaItemIndex is marked
                                ' Selected. An index outside the list marks none.
                                If itemIndex = mediaItem.SelectedRelatedMediaItemIndex Then
                                    mItemInfo.InfoState = 1
                                End If
                                mediaItemInfos.Add(mItemInfo)
                                relatedItem = Nothing
                            Next
                        Case MediaItem.ContentTypesEnum.Command
                            mediaItemInfos.Add(New MediaItemInfo(MediaItemInfo.InfoTypeEnum.CommandText, 0, item.CommandText))
                    End Select
                    If item.NowPlayingItems.Any Then
                        ' IgnoreAndPopulate leaves properties holding their default values out of
                        ' the JSON.
                        mediaItemInfos.Add(New MediaItemInfo(MediaItemInfo.InfoTypeEnum.NowPlayingUpdate, 0, JsonConvert.SerializeObject(item.NowPlayingItems, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})))
                    End If

                    If mediaItemInfos.Count > 0 Then
                        Dim insertCommandText As XElement = <sql>
                                                                   INSERT INTO MediaInfos (MediaId,InfoType,InfoIndex,InfoState,Value,StringValue)
                                                                   VALUES(@MediaId,@InfoType,@InfoIndex,@InfoState,@Value,@StringValue)
                                                               </sql>
                        Using insertCommand = New SqlCommand(insertCommandText.Value.Trim, dbConnection, dbTransaction)

                            insertCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                            insertCommand.Parameters.Add("@InfoType", SqlDbType.Int).Value = 0
                            insertCommand.Parameters.Add("@InfoIndex", SqlDbType.Int).Value = 0
                            insertCommand.Parameters.Add("@InfoState", SqlDbType.Int).Value = 0
                            insertCommand.Parameters.Add("@Value", SqlDbType.Int).Value = DBNull.Value
                            insertCommand.Parameters.Add("@StringValue", SqlDbType.NVarChar).Value = DBNull.Value

                            For Each mediaInfo In mediaItemInfos

                                With mediaInfo
                                    insertCommand.Parameters("@InfoType").Value = .InfoType
                                    insertCommand.Parameters("@InfoIndex").Value = .InfoIndex
                                    insertCommand.Parameters("@InfoState").Value = .InfoState
                                    ' A Value of 0 and a blank StringValue are both stored as
                                    ' NULL.
                                    insertCommand.Parameters("@Value").Value = If(.Value <> 0, .Value, DBNull.Value)
                                    insertCommand.Parameters("@StringValue").Value = If(String.IsNullOrWhiteSpace(.StringValue), DBNull.Value, .StringValue)
                                End With
                                Try
                                    insertCommand.ExecuteNonQuery()
                                Catch ex As Exception
                                    dbTransaction.Rollback()
                                    _DebugStream.ReportError($"adding the Info '{mediaInfo.ToString}' to Media item {item.MediaId}", ex, silent)
                                    _DebugStream.ExitMethod(ThisMethodName, "failed to insert into MediaInfos")
                                    Return False
                                End Try
                            Next
                        End Using
                    End If

                    ' MediaAttributes and MediaDeck are only touched when the Attributes flag is
                    ' set. Without it, existing rows for both tables stay as they are.
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.FullAttributes) <> 0 Then

                        'attributes
                        Dim deleteAttributesSqlText = "DELETE FROM [MediaAttributes] WHERE MediaId=@MediaId"
                        Using deleteCommand = New SqlCommand(deleteAttributesSqlText, dbConnection, dbTransaction)
                            deleteCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                            Try
                                DatabaseFn.ExecuteScalarRetry(deleteCommand, 5, 10)
                            Catch ex As Exception
                                dbTransaction.Rollback()
                                _DebugStream.ReportError($"removing any old Attributes for Media item {item.MediaId}", ex, silent)
                                _DebugStream.ExitMethod(ThisMethodName, "failed to delete from MediaAttributes")
                                Return False
                            End Try
                        End Using
                        If item.ItemAttributes IsNot Nothing AndAlso item.ItemAttributes.Count > 0 Then
                            Dim insertAttributesSqlText = "INSERT INTO [MediaAttributes]
   ([MediaId]
    ,[StationId]
    ,[AttributeType]
    ,[AttributeIndex]
    ,[AttributeNumber]
    ,[AttributeLevel])
VALUES
    (@MediaId
    ,@StationId
    ,@AttributeType
    ,@AttributeIndex
    ,@AttributeNumber
    ,@AttributeLevel)"
                            Using insertCommand = New SqlCommand(insertAttributesSqlText, dbConnection, dbTransaction)
                                insertCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                                insertCommand.Parameters.Add("@StationId", SqlDbType.Int).Value = 0
                                insertCommand.Parameters.Add("@AttributeType", SqlDbType.Int).Value = 0
                                insertCommand.Parameters.Add("@AttributeIndex", SqlDbType.Int).Value = 0
                                insertCommand.Parameters.Add("@AttributeNumber", SqlDbType.Int).Value = 0
                                insertCommand.Parameters.Add("@AttributeLevel", SqlDbType.Int).Value = DBNull.Value

                                ' Distinct relies on ItemAttribute's equality, so attributes it
                                ' treats as equal are written once. Attributes with a number of 0
                                ' or less are never stored.
                                For Each distinctAttribute In item.ItemAttributes.Distinct 'Cycle thru the distinct attribites
                                    With distinctAttribute
                                        If .AttributeNumber <= 0 Then Continue For
                                        insertCommand.Parameters("@StationId").Value = .StationId
                                        insertCommand.Parameters("@AttributeType").Value = .AttributeType
                                        insertCommand.Parameters("@AttributeIndex").Value = .AttributeIndex
                                        insertCommand.Parameters("@AttributeNumber").Value = .AttributeNumber
                                        ' An AttributeLevel of 0 is stored as NULL.
                                        insertCommand.Parameters("@AttributeLevel").Value = If(.AttributeLevel <> 0, .AttributeLevel, DBNull.Value)

                                        Try
                                            DatabaseFn.ExecuteNonQueryRetry(insertCommand, 5, 250)
                                        Catch ex As Exception
                                            dbTransaction.Rollback()
                                            _DebugStream.ReportError($"adding the Attribute '{distinctAttribute.ToString}' to Media item {mediaItem.MediaId}", ex, silent)
                                            _DebugStream.ExitMethod(ThisMethodName, "failed to insert into MediaAttributes")
                                            Return False
                                        End Try
                                    End With

                                Next
                            End Using
                        End If

                        'handle the enhanced mode deck changes
                        If _MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode Then

                            'first get the existing decks and update them as required
                            Dim existingDecks As New List(Of Media.MediaDeckItem)
                            ' Errors while reading or changing MediaDeck are not caught here. They
                            ' reach the outer handler, and disposing the uncommitted transaction
                            ' rolls back everything written so far.
                            Using readDeckForMediaIdCommand = New SqlCommand("SELECT * FROM MediaDeck WHERE MediaId=@MediaId ORDER by StationId", dbConnection, dbTransaction)
                                readDeckForMediaIdCommand.Parameters.AddWithValue("@MediaId", item.MediaId)
                                Using deckReader = DatabaseFn.ExecuteReaderRetry(readDeckForMediaIdCommand, 5, 250)
                                    While deckReader.Read
                                        Dim deckItem = New Media.MediaDeckItem With {.StationId = SafeItem(Of Integer)(deckReader, "StationId", 0), .ItemType = SafeItem(Of Integer)(deckReader, "ItemType", 0)}
                                        Schedule.Storage.FillMediaDeckItemFromReader(deckReader, deckItem)
                                        existingDecks.Add(deckItem)
                                    End While
                                End Using
                            End Using
                            'Standardise the catagory attributes
                            Dim attributeCollection = item.ItemAttributes
                            ' ToList makes a separate list, so adding and removing categories for
                            ' the deck logic leaves item.ItemAttributes unchanged.
                            Dim newCategories = (From i As ItemAttribute In attributeCollection
                                                 Where i.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category).ToList
                            'Remove all the categories in the attribute collection and then add them back in again 
                            Dim stationIdsUsingParentCatalogue = (From s As StationInfo In _MyriadDatabase.Stations.Values
                                                                  Where s.ParentStationId.HasValue
                                                                  Select s.StationId).ToList
                            ' Categories on child stations are dropped, and each remaining
                            ' category is copied to every station whose ParentStationId is the
                            ' category's station. For example, station 2 has ParentStationId 1 and
                            ' the categories are (1, index 1, number 7) and (2, index 1, number
                            ' 9). The result is (1,1,7) and (2,1,7). A child station's deck
                            ' follows its parent's categories.
                            newCategories.RemoveAll(Function(c) stationIdsUsingParentCatalogue.Contains(c.StationId))
                            ' Iterate over a snapshot, because the loop appends to newCategories.
                            For Each c In newCategories.ToList
                                Dim categoryId = c
                                Dim stationIdsUsingCatalogue = (From s As StationInfo In _MyriadDatabase.Stations.Values
                                                                Where s.ParentStationId.HasValue AndAlso s.ParentStationId.Value = categoryId.StationId
                                                                Select s.StationId).ToList
                                For Each stationId In stationIdsUsingCatalogue
                                    newCategories.Add(New ItemAttribute(stationId, AttributeTypeInfo.AttributesTypeEnum.Category, categoryId.AttributeIndex, categoryId.AttributeNumber))
                                Next
                            Next
                            'Now loop thru all the station decks

                            Using deleteDeckItemCommand = New SqlCommand("DELETE FROM MediaDeck WHERE MediaId=@MediaID AND StationId=@StationId AND CategoryIndex=@CategoryIndex AND CategoryNumber=@CategoryNumber", dbConnection, dbTransaction)
                                deleteDeckItemCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                                deleteDeckItemCommand.Parameters.Add("@StationId", SqlDbType.Int).Value = 0
                                deleteDeckItemCommand.Parameters.Add("@CategoryIndex", SqlDbType.Int).Value = 0
                                deleteDeckItemCommand.Parameters.Add("@CategoryNumber", SqlDbType.Int).Value = 0

                                ' The list is iterated over a copy because matching entries are
                                ' removed from it inside the loop.
                                For Each existingDeck In existingDecks.ToList
                                    Dim deckStationId = existingDeck.StationId
                                    If stationIdsUsingParentCatalogue.Contains(deckStationId) Then
                                        ' A child station uses its parent's id for the
                                        ' scheduling-inhibit check. The id came from stations that
                                        ' have a ParentStationId, so the value is present.
                                        deckStationId = (From s As StationInfo In _MyriadDatabase.Stations.Values
                                                         Where s.StationId = deckStationId
                                                         Select s.ParentStationId).FirstOrDefault().Value
                                    End If
                                    Dim removeFromDeck As Boolean = False
                                    ' A deck row is removed when scheduling is inhibited for the
                                    ' (parent) station, or when no category matches its own
                                    ' StationId, CategoryIndex and CategoryNumber.
                                    If item.IsItemSchedulingInhibited(deckStationId) Then
                                        removeFromDeck = True
                                    ElseIf Not newCategories.Any(Function(c) c.StationId = existingDeck.StationId AndAlso c.AttributeIndex = existingDeck.CategoryIndex AndAlso c.AttributeNumber = existingDeck.CategoryNumber) Then
                                        removeFromDeck = True
                                    End If
                                    If removeFromDeck Then
                                        deleteDeckItemCommand.Parameters("@StationId").Value = existingDeck.StationId
                                        deleteDeckItemCommand.Parameters("@CategoryIndex").Value = existingDeck.CategoryIndex
                                        deleteDeckItemCommand.Parameters("@CategoryNumber").Value = existingDeck.CategoryNumber
                                        ' The entry is dropped from existingDecks only when a row
                                        ' was actually deleted. Entries left in the list are
                                        ' treated as present when new deck rows are inserted
                                        ' below.
                                        If DatabaseFn.ExecuteNonQueryRetry(deleteDeckItemCommand, 5, 250) > 0 Then
                                            existingDecks.Remove(existingDeck)
                                        End If
                                    End If
                                Next
                            End Using
                            Dim insertDeckItemText As String = "INSERT INTO [dbo].[MediaDeck]
           ([MediaId]
           ,[StationId]
           ,[ItemType]
           ,[CategoryIndex]
           ,[CategoryNumber]
           ,[Position])
     VALUES
           (@MediaId
           ,@StationId
           ,@ItemType
           ,@CategoryIndex
           ,@CategoryNumber
           ,@Position)"
                            Using insertDeckItemCommand = New SqlCommand(insertDeckItemText, dbConnection, dbTransaction)
                                insertDeckItemCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                                insertDeckItemCommand.Parameters.Add("@StationId", SqlDbType.Int).Value = 0
                                insertDeckItemCommand.Parameters.Add("@ItemType", SqlDbType.Int).Value = item.ItemType
                                insertDeckItemCommand.Parameters.Add("@CategoryIndex", SqlDbType.Int).Value = 0
                                insertDeckItemCommand.Parameters.Add("@CategoryNumber", SqlDbType.Int).Value = 0
                                insertDeckItemCommand.Parameters.Add("@Position", SqlDbType.Int).Value = 0

                                For Each newCategory In newCategories
                                    Dim categoryStationId = newCategory.StationId
                                    If stationIdsUsingParentCatalogue.Contains(categoryStationId) Then
                                        categoryStationId = (From s As StationInfo In _MyriadDatabase.Stations.Values
                                                             Where s.StationId = categoryStationId
                                                             Select s.ParentStationId).FirstOrDefault().Value
                                    End If
                                    ' A deck row is added only for a category with a positive
                                    ' number, on a station that is not inhibited (checked through
                                    ' the parent for child stations), and with no matching row
                                    ' already in existingDecks.
                                    If newCategory.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category AndAlso newCategory.AttributeNumber > 0 AndAlso Not mediaItem.IsItemSchedulingInhibited(categoryStationId) AndAlso Not existingDecks.Any(Function(d) d.StationId = newCategory.StationId AndAlso d.CategoryIndex = newCategory.AttributeIndex AndAlso d.CategoryNumber = newCategory.AttributeNumber) Then
                                        insertDeckItemCommand.Parameters("@StationId").Value = newCategory.StationId
                                        insertDeckItemCommand.Parameters("@CategoryIndex").Value = newCategory.AttributeIndex
                                        insertDeckItemCommand.Parameters("@CategoryNumber").Value = newCategory.AttributeNumber
                                        ' A new item goes 30 after the current last position of
                                        ' that station, type and category. For example, a last
                                        ' position of 120 gives 150.
                                        insertDeckItemCommand.Parameters("@Position").Value = _MyriadDatabase.ScheduleStorage.ReadLastDeckPosition(newCategory.StationId, item.ItemType, newCategory.AttributeNumber, silent) + 30

                                        'if nothing is inserted it already exists in the database so this can be ignored
                                        DatabaseFn.ExecuteNonQueryRetry(insertDeckItemCommand, 5, 250)
                                    End If
                                Next
                            End Using
                        End If

                    End If

                    ' Notes are replaced as a whole set, and only when the Notes flag is set.
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.FullNotes) <> 0 Then
                        'Notes
                        Dim deleteNoteSqlText = "DELETE FROM [MediaNotes] WHERE MediaId=@MediaId"
                        Using deleteCommand = New SqlCommand(deleteNoteSqlText, dbConnection, dbTransaction)
                            deleteCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                            Try
                                DatabaseFn.ExecuteScalarRetry(deleteCommand, 5, 10)
                            Catch ex As Exception
                                dbTransaction.Rollback()
                                _DebugStream.ReportError($"removing any old Notes for Media item {item.MediaId}", ex, silent)
                                _DebugStream.ExitMethod(ThisMethodName, "failed to delete from MediaNotes")
                                Return False
                            End Try
                        End Using
                        If item.Notes.Count > 0 Then
                            Dim insertNoteCommandText As XElement = <sql>
                                                                       INSERT INTO MediaNotes (MediaId,NoteType,StartDateTimeUtc,EndDateTimeUtc,StartTime,EndTime,Notes)
                                                                       VALUES(@MediaId,@NoteType,@StartDateTimeUtc,@EndDateTimeUtc,@StartTime,@EndTime,@Notes)
                                                                   </sql>
                            Using insertCommand = New SqlCommand(insertNoteCommandText.Value.Trim, dbConnection, dbTransaction)

                                insertCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                                insertCommand.Parameters.Add("@NoteType", SqlDbType.Int).Value = 0
                                insertCommand.Parameters.Add("@StartDateTimeUtc", SqlDbType.DateTime).Value = DBNull.Value
                                insertCommand.Parameters.Add("@EndDateTimeUtc", SqlDbType.DateTime).Value = DBNull.Value
                                insertCommand.Parameters.Add("@StartTime", SqlDbType.Float).Value = DBNull.Value
                                insertCommand.Parameters.Add("@EndTime", SqlDbType.Float).Value = DBNull.Value
                                insertCommand.Parameters.Add("@Notes", SqlDbType.NVarChar).Value = ""

                                For Each note In item.Notes

                                    With note
                                        insertCommand.Parameters("@NoteType").Value = .NoteType
                                        ' Dates are stored in UTC and only when the note has a
                                        ' date range. Otherwise both are NULL.
                                        insertCommand.Parameters("@StartDateTimeUtc").Value = If(Not .HasDateRange, DBNull.Value, .StartDateTime.ToUniversalTime)
                                        insertCommand.Parameters("@EndDateTimeUtc").Value = If(Not .HasDateRange, DBNull.Value, .EndDateTime.ToUniversalTime)
                                        ' Times are stored as seconds. For example, 06:30 is
                                        ' stored as 23400. Both are NULL without a time range.
                                        insertCommand.Parameters("@StartTime").Value = If(Not .HasTimeRange, DBNull.Value, .StartTime.TotalSeconds)
                                        insertCommand.Parameters("@EndTime").Value = If(Not .HasTimeRange, DBNull.Value, .EndTime.TotalSeconds)
                                        ' A note with no text is stored as "".
                                        insertCommand.Parameters("@Notes").Value = If(.Notes, "")

                                    End With
                                    Try
                                        DatabaseFn.ExecuteNonQueryRetry(insertCommand, 5, 250)
                                    Catch ex As Exception
                                        dbTransaction.Rollback()
                                        _DebugStream.ReportError($"adding the Note '{note.ToString}' to Media item {item.MediaId}", ex, silent)
                                        _DebugStream.ExitMethod(ThisMethodName, "failed to insert into MediaNotes")
                                        Return False
                                    End Try
                                Next
                            End Using
                        End If
                    End If

                    ' Custom fields are replaced as a whole set, and only when the CustomFields
                    ' flag is set.
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.CustomFields) <> 0 Then
                        'Custome Fields
                        Dim deleteCustomFieldsSqlText = "DELETE FROM [MediaCustomFields] WHERE MediaId=@MediaId"
                        Using deleteCommand = New SqlCommand(deleteCustomFieldsSqlText, dbConnection, dbTransaction)
                            deleteCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                            Try
                                DatabaseFn.ExecuteScalarRetry(deleteCommand, 5, 10)
                            Catch ex As Exception
                                dbTransaction.Rollback()
                                _DebugStream.ReportError($"removing any old Custom Field values for Media item {item.MediaId}", ex, silent)
                                _DebugStream.ExitMethod(ThisMethodName, "failed to delete from MediaCustomFields")
                                Return False
                            End Try
                        End Using
                        If item.CustomFields.Count > 0 Then
                            Dim insertCommandText As XElement = <sql>
                                                                   INSERT INTO MediaCustomFields (MediaId,FieldType,FieldValue)
                                                                   VALUES(@MediaId,@FieldType,@FieldValue)
                                                               </sql>
                            Using insertCommand = New SqlCommand(insertCommandText.Value.Trim, dbConnection, dbTransaction)

                                insertCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                                insertCommand.Parameters.Add("@FieldType", SqlDbType.Int).Value = 0
                                insertCommand.Parameters.Add("@FieldValue", SqlDbType.NVarChar).Value = ""

                                For Each customFieldKvp In item.CustomFields

                                    ' An empty or Nothing value writes no row. Because all rows
                                    ' were deleted first, this clears that field.
                                    If Not String.IsNullOrEmpty(customFieldKvp.Value) Then
                                        insertCommand.Parameters("@FieldType").Value = customFieldKvp.Key
                                        ' Left returns the whole string when it is shorter than
                                        ' 250 characters.
                                        insertCommand.Parameters("@FieldValue").Value = Left(customFieldKvp.Value, 250)
                                        Try
                                            insertCommand.ExecuteNonQuery()
                                        Catch ex As Exception
                                            dbTransaction.Rollback()
                                            _DebugStream.ReportError($"adding the Custom Field '{customFieldKvp.Key.ToString}' to Media item {item.MediaId}", ex, silent)
                                            _DebugStream.ExitMethod(ThisMethodName, "failed to insert into MediaCustomFields")
                                            Return False
                                        End Try
                                    End If
                                Next
                            End Using
                        End If
                    End If

                    If (additionalInfo And MediaItem.AdditionalInfoEnum.Copyright) <> 0 And item.Copyright IsNot Nothing Then
                        'do the copyright
                        If Not item.Copyright.HasContent Then
                            'Delete the copyright
                            Dim deleteCopyrightSqlText = "DELETE FROM [MediaCopyright] WHERE MediaId=@MediaId"
                            Using deleteCommand = New SqlCommand(deleteCopyrightSqlText, dbConnection, dbTransaction)
                                deleteCommand.Parameters.Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                                Try
                                    DatabaseFn.ExecuteScalarRetry(deleteCommand, 5, 10)
                                Catch ex As Exception
                                    dbTransaction.Rollback()
                                    _DebugStream.ReportError($"removing the old copyright information for Media item {item.MediaId}", ex, silent)
                                    _DebugStream.ExitMethod(ThisMethodName, "failed to delete from MediaCopyright")
                                    Return False
                                End Try
                            End Using
                        Else

                            Dim commandSetParams = _UpdateCopyrightCmdSetParams
                            Dim existingItem = item.Copyright

                            'does one exist?
                            Dim updateCopyrightText As XElement = <sql>
                                                                UPDATE [MediaCopyright]
                                                                    SET [MediaId] = @MediaId,[StartOffset]=@StartOffset
                                                                        ,[CopyrightTitle] = @CopyrightTitle,[Performer] = @Performer
                                                                        ,[RecordingNumber] = @RecordingNumber,[RecordLabel] = @RecordLabel
                                                                        ,[ISRC] = @ISRC,[License] = @License
                                                                        ,[Composer] = @Composer,[Lyricist] = @Lyricist,[Publisher] = @Publisher,[Promoter] = @Promoter
                                                                        ,[Address] = @Address,[PRS] = @PRS
                                                                        ,[TotalDuration] = @TotalDuration,[MusicDuration] = @MusicDuration
                                                                        ,[Custom1] = @Custom1, [Custom2] = @Custom2, [Custom3] = @Custom3, [Custom4] = @Custom4
                                                                    WHERE [MediaId]=@MediaId
                                                             </sql>
                            Using updateCommand = New SqlCommand(updateCopyrightText.Value, dbConnection, dbTransaction)
                                ' The third argument is False for the UPDATE statement and True
                                ' for the INSERT.
                                commandSetParams(mediaItem, updateCommand, False)
                                Try
                                    Dim numAffected = updateCommand.ExecuteNonQuery()
                                    If numAffected = 0 Then
                                        _DebugStream.Append("No UPDATE, so INSERTing")
                                        Dim insertCopyrightText As XElement = <sql>
                                                                                INSERT INTO [MediaCopyright]
                                                                                           ([MediaId],[StartOffset]
                                                                                           ,[CopyrightTitle],[Performer]
                                                                                           ,[RecordingNumber],[RecordLabel]
                                                                                           ,[ISRC],[License]
                                                                                           ,[Composer],[Lyricist],[Publisher],[Promoter]
                                                                                           ,[Address],[PRS]
                                                                                           ,[TotalDuration],[MusicDuration]
                                                                                           ,[Custom1],[Custom2],[Custom3],[Custom4])
                                                                                     VALUES
                                                                                           (@MediaId,@StartOffset
                                                                                           ,@CopyrightTitle,@Performer
                                                                                           ,@RecordingNumber,@RecordLabel
                                                                                           ,@ISRC,@License
                                                                                           ,@Composer,@Lyricist,@Publisher,@Promoter
                                                                                           ,@Address,@PRS
                                                                                           ,@TotalDuration,@MusicDuration
                                                                                           ,@Custom1,@Custom2,@Custom3,@Custom4)
                                                                                   </sql>
                                        Using insertCommand = New SqlCommand(insertCopyrightText.Value.Trim, dbConnection, dbTransaction)
                                            commandSetParams(mediaItem, insertCommand, True)

                                            Try
                                                _DebugStream.Append(DatabaseFn.ExecuteNonQueryRetry(insertCommand, 5, 250) & " INSERTed")
                                            Catch ex As Exception
                                                dbTransaction.Rollback()
                                                _DebugStream.ReportError($"adding the copyright details to Media item {mediaItem.MediaId}", ex, silent)
                                                _DebugStream.ExitMethod(ThisMethodName, "failed to insert into MediaCopyright")
                                                Return False
                                            End Try
                                        End Using
                                    End If
                                Catch ex As Exception
                                    dbTransaction.Rollback()
                                    _DebugStream.ReportError($"updating a media items copyright details in the Database {mediaItem.MediaId}", ex, silent)
                                    _DebugStream.ExitMethod(ThisMethodName, "failed to write copyright")
                                    Return False
                                End Try
                            End Using
                        End If
                    End If
                    If (additionalInfo And MediaItem.AdditionalInfoEnum.ItemScheduling) <> 0 AndAlso item.ItemScheduling IsNot Nothing Then
                        ' Scheduling is written on the same connection and transaction, so a
                        ' failure there also undoes everything above.
                        If Not WriteItemSchedulingInternal(mediaItem, dbConnection, dbTransaction, silent) Then
                            dbTransaction.Rollback()
                            _DebugStream.ExitMethod(ThisMethodName, "failed to delete from MediaCopyright")
                            Return False
                        End If

                    End If

                    'remove from the deleted items
                    Dim removeDeletedSqlText = "DELETE FROM [dbo].[DeletedMedia] WHERE MediaId=@MediaId"
                    ' A failure here is only reported. The save still commits.
                    Using removeCommand = New SqlCommand(removeDeletedSqlText, dbConnection, dbTransaction)
                        removeCommand.Parameters.AddWithValue("@MediaId", item.MediaId)
                        Try
                            removeCommand.ExecuteNonQuery()
                        Catch ex As SqlException
                            _DebugStream.ReportError($"removing media item {item.MediaId} from the DeletedMedia list", ex, True)
                        Catch ex As Exception
                            _DebugStream.ReportError($"removing media item {item.MediaId} from the DeletedMedia list", ex, True)
                        End Try
                    End Using

                    ' Everything after Commit runs on committed data. If a later step throws, the
                    ' outer handler reports a failure and returns False, but the database changes
                    ' stay in place.
                    dbTransaction.Commit()
                    If (flags And WriteMediaItemFlags.WriteMetadataToFile) <> 0 Then
                        ' Metadata is written to the file only when the flag is set and the
                        ' content is known to exist.
                        If mediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes Then
                            _DebugStream.Append("writing metadata to file")
                            mediaItem.WriteToFile(mediaItem.MediaLocation, silent)
                        End If
                    End If

                    If (flags And WriteMediaItemFlags.InhibitWriteHistory) = 0 Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Written, item.MediaId, "", "", EventItem.DirectoryEventStatusEnum.Success)
                    End If

                    ' Listeners are told only after the commit. The arguments are built from the
                    ' preview arguments, so they carry the same MediaId and item.
                    RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(actionEventArgs))
                    ' The item is marked as saved only after the commit and the notifications.
                    item.SavedInDatabase = True
                    _DebugStream.ExitMethod(ThisMethodName, "Success")
                    Return True

                End Using
            End Using
        Catch ex As Exception
            ' This catches connection failures and any exception not handled above. Disposing the
            ' uncommitted transaction rolls back whatever had been written.
            If (flags And WriteMediaItemFlags.InhibitWriteHistory) = 0 Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Written, item.MediaId, "", ex.Message, EventItem.DirectoryEventStatusEnum.Failed)
            End If
            _DebugStream.ReportError($"getting a connection to the database to write a media item {mediaItem.MediaId}", ex, silent)
            _DebugStream.ExitMethod(ThisMethodName, "Failed")
            Return False
        End Try

    End Function

#End Region

End Class
