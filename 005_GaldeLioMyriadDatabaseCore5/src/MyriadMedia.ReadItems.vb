Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text

Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaItemType

Partial Public Class MyriadMedia : Implements IMedia
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Within this code it only gates the enter and exit logging of ReadItemScheduling.
    ''' </summary>
    Private ReadOnly DebugLogReadMediaCalls As Boolean

#Region "Read Support Functions"

    ''' <summary>
    ''' reads the image(s) for a media item. 
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="firstOnly">flag indicating if all images should be returned or just the first image only</param>
    ''' <returns></returns>
    Public Function ReadItemImages(ByVal mediaId As Integer,
                                   ByVal firstOnly As Boolean) As List(Of MediaImage)
        ' Stays Nothing until the first image is found. The local-cache check runs only while it
        ' is unset. Once set, the thumbnails of each image are built with the location type it
        ' holds.
        Dim force As Nullable(Of LocationTypeEnum) = Nothing

        Try
            Dim images As New List(Of MediaImage)

            Dim imageNumber As Integer = 1

            Do
                Dim imageLocationPrivate As String = Nothing

                Dim imageLocation As String
                Dim imageSmallThumbnailLocation As String
                Dim imageMediumThumbnailLocation As String

                '
                ' see if the image exists in the temp/local cache (if there is one)
                '
                If MyriadDatabase.IsLocalCacheActive AndAlso force Is Nothing Then
                    Dim localImageLocation As String = GetMediaItemImageFilename(
                                                            mediaId:=mediaId,
                                                            locationType:=LocationTypeEnum.Local,
                                                            imageNumber:=imageNumber,
                                                            imageType:=MediaImage.ImageTypeEnum.Standard)
                    ' The local cache only counts when its main image file exists. Otherwise the
                    ' private location is tried.
                    If IO.File.Exists(localImageLocation) Then
                        force = LocationTypeEnum.Local
                        imageLocationPrivate = localImageLocation
                    End If
                End If

                If imageLocationPrivate Is Nothing Then

                    '
                    ' not found in the cache, read from the database for the primary image
                    '
                    imageLocationPrivate = GetMediaItemImageFilename(mediaId, LocationTypeEnum.Private, imageNumber, MediaImage.ImageTypeEnum.Standard)

                    '
                    ' if that doesn't exist, then there are no more images. 
                    '
                    If IO.File.Exists(imageLocationPrivate) = False Then
                        ' The first missing main image at the private location ends the list, so
                        ' numbering must be contiguous from 1. A gap hides every later image.
                        Exit Do
                    End If

                    force = LocationTypeEnum.Private
                End If

                '
                ' the image exists.
                ' get the remaining image details from the cache, if present, else from the 
                imageLocation = imageLocationPrivate

                ' The thumbnail names are built, not checked for existence.
                imageSmallThumbnailLocation = GetMediaItemImageFilename(mediaId, force.Value, imageNumber, MediaImage.ImageTypeEnum.SmallThumbnail)
                imageMediumThumbnailLocation = GetMediaItemImageFilename(mediaId, force.Value, imageNumber, MediaImage.ImageTypeEnum.MediumThumbnail)

                images.Add(New MediaImage With {
                    .Location = imageLocation,
                    .SmallThumbnailLocation = imageSmallThumbnailLocation,
                    .MediumThumbnailLocation = imageMediumThumbnailLocation
                           })

                '
                ' quit out if only the first image was wanted
                '
                If firstOnly = True Then
                    Exit Do
                End If

                imageNumber += 1
            Loop

            ' No images, or any exception in the loop, gives Nothing rather than an empty list.
            If images.Count > 0 Then
                Return images
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' reads a range of items from the database.
    ''' Note that this connects to the DB for itself and does NOT benefit from the shared read connection
    ''' </summary>
    ''' <param name="firstMediaId"></param>
    ''' <param name="lastMediaId"></param>
    ''' <param name="populateMissingSequences">flag indicating if numbers that do not exist in the database 
    ''' will be returned by this function as null items</param>
    ''' <param name="additionalInfo">what additional information to retrieve</param>
    ''' <returns></returns>
    <Obsolete("Consider using new ReadItemsRange overload with attributesStationId parameter")>
    Public Function ReadItemsRange(ByVal firstMediaId As Integer, ByVal lastMediaId As Integer, populateMissingSequences As Boolean, ByVal additionalInfo As MediaItem.AdditionalInfoEnum, Optional ByVal silentMode As Boolean = False) As MediaItems Implements IMedia.ReadItemsRange
        ' Station 0 is passed as the attributes station for this overload.
        Return ReadItemsRange(firstMediaId, lastMediaId, 0, populateMissingSequences, additionalInfo, silentMode)
    End Function

    ''' <summary>
    ''' reads a range of items from the database.
    ''' Note that this connects to the DB for itself and does NOT benefit from the shared read connection
    ''' </summary>
    ''' <param name="firstMediaId"></param>
    ''' <param name="lastMediaId"></param>
    ''' <param name="attributesStationId">station id filter </param>
    ''' <param name="populateMissingSequences">flag indicating if numbers that do not exist in the database 
    ''' will be returned by this function as null items</param>
    ''' <param name="additionalInfo">what additional information to retrieve</param>
    ''' <returns></returns>
    Public Function ReadItemsRange(ByVal firstMediaId As Integer, ByVal lastMediaId As Integer, ByVal attributesStationId As Integer, populateMissingSequences As Boolean, ByVal additionalInfo As MediaItem.AdditionalInfoEnum, ByVal silentMode As Boolean) As MediaItems
        Dim entryParams As String = $"firstMediaId:{firstMediaId}, lastMediaId:{lastMediaId},attributesStationId:{attributesStationId},additionalInfo:{additionalInfo}"

        EnterMethod(entryParams)

        ' Each early return after EnterMethod calls ExitMethod first, so entry and exit logging
        ' stay paired.
        If IsMediaIdValid(firstMediaId) = False Then
            ExitMethod(DebugMode.Maximum, "Invalid firstMediaId")
            Return Nothing
        End If

        ' lastMediaId is passed through ToRange with firstMediaId and MaxMediaId before it is used
        ' both as the query's upper bound and as the limit of the trailing filler loop.
        lastMediaId = lastMediaId.ToRange(firstMediaId, _MyriadDatabase.MaxMediaId)

        Dim result As New MediaItems

        Try
            Using cn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Dim sql As New StringBuilder("SELECT ")
                AddReadMediaSelectSql(sql, additionalInfo, Nothing)
                With sql
                    .Append(" WHERE MediaId>=@FirstMedia AND MediaId <=@LastMedia")
                    .Append(" ORDER BY MediaId ASC")
                End With

                Using cm As New SqlClient.SqlCommand(sql.ToString, cn)
                    With cm.Parameters
                        ' @StationId is supplied for the select text built by
                        ' AddReadMediaSelectSql. The WHERE clause itself only uses the two range
                        ' parameters.
                        .Add("@StationId", SqlDbType.Int).Value = attributesStationId
                        .Add("@FirstMedia", SqlDbType.Int).Value = firstMediaId
                        .Add("@LastMedia", SqlDbType.Int).Value = lastMediaId
                    End With

                    Try
                        Dim reader As SqlDataReader = ExecuteReaderRetry(cm, 5, 250)
                        ' nextId is the next id expected in ascending order, so the filler loops
                        ' rely on the ORDER BY MediaId ASC. For example, range 10 to 15 with rows
                        ' 11 and 13 gives 10 (filler), 11, 12 (filler), 13, 14 (filler), 15
                        ' (filler).
                        Dim nextId As Integer = firstMediaId

                        With reader
                            While .Read
                                Dim item As New MediaItem(SafeItem(Of Integer)(reader, "MediaId", 0))
                                If FillMediaItemFromReader(item, reader, attributesStationId, additionalInfo, Nothing, Nothing, True, silentMode) = FillMediaItemResultEnum.Ok Then
                                    '
                                    ' cache management
                                    '
                                    CacheAdd(item, attributesStationId)
                                End If

                                If populateMissingSequences = True Then
                                    '
                                    ' if there were numbers between the last ItemId and this one, then add
                                    ' blank items by way of filler.
                                    '
                                    While nextId < item.MediaId
                                        result.Add(New MediaItem(nextId))
                                        nextId += 1
                                    End While

                                End If
                                ' Added whether or not FillMediaItemFromReader returned Ok. Only
                                ' Ok items go into the cache.
                                result.Add(item)
                                nextId = item.MediaId + 1
                            End While

                            If populateMissingSequences = True Then
                                '
                                ' finally, if some items are still missing because we havent' found 
                                ' lastMediaId in range and nextId is less than lastMediaId, fill in the gaps
                                '
                                While nextId <= lastMediaId
                                    result.Add(New MediaItem(nextId))
                                    nextId += 1
                                End While
                            End If
                        End With
                    Catch ex As Exception
                        ReportError($"reading media items {firstMediaId} to {lastMediaId} from the Database", ex, silentMode)
                        ExitMethod(DebugMode.Maximum, "failed to read item")
                        Return Nothing
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ReportError($"getting a connection to the database to read media items {firstMediaId} to {lastMediaId} ", ex, silentMode)
            ExitMethod(DebugMode.Maximum, "Failed")
            Return Nothing
        End Try

        ExitMethod($"returning {result.Count} items")
        Return result
    End Function

    <Obsolete("Consider using new ReadItems with attributesStationId parameter")>
    Public Function ReadItems(ByVal mediaIds As List(Of Integer), ByVal populateMissingItems As Boolean, ByVal additionalInfo As MediaItem.AdditionalInfoEnum, Optional ByVal silentMode As Boolean = False) As MediaItems Implements IMedia.ReadItems
        ' Station 0 and no alreadyReadIds list are passed for this overload.
        Return PrvReadItems(mediaIds, 0, populateMissingItems, additionalInfo, Nothing, silentMode)
    End Function

    <Obsolete("This method is obsolete, Call ReadItemsAsync instead.")>
    Public Function ReadItems(ByVal mediaIds As List(Of Integer), ByVal attributesStationId As Integer, populateMissingItems As Boolean, ByVal additionalInfo As MediaItem.AdditionalInfoEnum, ByVal silentMode As Boolean) As MediaItems Implements IMedia.ReadItems
        Return PrvReadItems(mediaIds, attributesStationId, populateMissingItems, additionalInfo, Nothing, silentMode)
    End Function

    ''' <summary>
    ''' reads a list of items, taking those already held in the cache from there and the rest from the database
    ''' </summary>
    Private Function PrvReadItems(ByVal mediaIds As List(Of Integer), ByVal attributesStationId As Integer, ByVal populateMissingItems As Boolean, ByVal additionalInfo As MediaItem.AdditionalInfoEnum, ByVal alreadyReadIds As List(Of Integer), ByVal silentMode As Boolean) As MediaItems
        EnterMethod(DebugMode.Maximum)

        ' A null or empty list returns Nothing, not an empty MediaItems.
        If mediaIds Is Nothing Then
            ExitMethod("no mediaIds list object supplied")
            Return Nothing
        ElseIf mediaIds.Count = 0 Then
            ExitMethod("no mediaIds supplied")
            Return Nothing
        End If

        Dim idsToRead As New List(Of Integer)

        CacheCleanup()

        Dim items As New List(Of ReadItemsClass)

        ' items holds one entry per requested id, in request order, including duplicates. That
        ' order is what the caller gets back.
        For Each mediaId As Integer In mediaIds
            Dim cachedItem As MediaItem = GetFromCache(mediaId, attributesStationId, additionalInfo)
            If cachedItem IsNot Nothing Then
                items.Add(New ReadItemsClass(mediaId, cachedItem.DeepCopy))
            Else
                items.Add(New ReadItemsClass(mediaId))
                idsToRead.Add(mediaId)
            End If
        Next

        idsToRead = idsToRead.Distinct.ToList

        If idsToRead.Count > 0 Then
            Try
                Using cn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                    Dim sql As New StringBuilder("SELECT ")
                    AddReadMediaSelectSql(sql, additionalInfo, Nothing)

                    ' The ids are written into the SQL as integers rather than as parameters,
                    ' joined with OR. For example, ids 5 and 7 give "Media.MediaId=5 OR Media
                    ' .MediaId=7". Each distinct id appears once because of the Distinct above.
                    Dim whereClause As New StringBuilder("Media.MediaId=" & New String(String.Join(" OR Media .MediaId=", idsToRead.Select(Function(x) x.ToString)).ToArray))
                    sql.AppendFormat(" WHERE {0}", whereClause.ToString)

                    Using cm As New SqlClient.SqlCommand(sql.ToString, cn)
                        cm.Parameters.Add("@StationId", SqlDbType.Int).Value = attributesStationId

                        Try
                            Dim reader As SqlDataReader = ExecuteReaderRetry(cm, 5, 250)

                            While reader.Read
                                Dim readMediaId As Integer = SafeItem(Of Integer)(reader, "MediaId", 0)
                                Dim item As New MediaItem(readMediaId)
                                If FillMediaItemFromReader(item, reader, attributesStationId, additionalInfo, Nothing, alreadyReadIds, True, silentMode) = FillMediaItemResultEnum.Ok Then
                                    CacheAdd(item, attributesStationId)
                                End If

                                ' Every request entry with this id gets the same MediaItem
                                ' instance, so a duplicated id in mediaIds yields repeated
                                ' references to one object. The item is assigned even when
                                ' FillMediaItemFromReader does not return Ok; in that case it is
                                ' simply not cached.
                                items.Where(Function(r) r.MediaId = readMediaId).ToList.ForEach(Sub(r) r.MediaItem = item)
                            End While
                        Catch ex As Exception
                            Dim idList As String = String.Join(",", mediaIds.Select(Function(x) x.ToString))
                            ReportError($"reading media items ({idList}) from the Database", ex, silentMode)
                            ExitMethod(DebugMode.Maximum, "failed to read items")
                            ' A read failure returns Nothing for the whole call, including ids
                            ' already satisfied from the cache.
                            Return Nothing
                        End Try
                    End Using
                End Using
            Catch ex As Exception
                Dim idList As String = String.Join(",", mediaIds.Select(Function(x) x.ToString))
                ReportError($"getting a connection to the database to read media items ({idList})", ex, silentMode)
                ExitMethod(DebugMode.Maximum, "Failed")
                Return Nothing
            End Try
        End If

        If populateMissingItems Then
            ' Only entries that were neither cached nor returned by the query get a filler. Its
            ' ContentExists is set to No (-1).
            items.Where(Function(r) r.MediaItem Is Nothing).ToList.ForEach(Sub(i) i.MediaItem = New MediaItem(i.MediaId) With {.ContentExists = MediaItem.ContentExistsEnum.No})
        End If

        ExitMethod(DebugMode.Maximum)

        ' Entries still without an item are dropped here. Without populateMissingItems the result
        ' can be shorter than mediaIds.
        Return New MediaItems(items.Where(Function(r) r.MediaItem IsNot Nothing).Select(Function(r) r.MediaItem))
    End Function

    ''' <summary>
    ''' finds the first media id with the given external reference
    ''' </summary>
    ''' <returns>the media id, or 0 if not found; lookupFailed is set when the read fails</returns>
    Public Function FindMediaIdByExternalReference(ByVal externalReference As String, ByVal silentMode As Boolean, Optional ByRef lookupFailed As Boolean = False) As Integer
        EnterMethod2(DebugMode.Normal, $"externalReference '{externalReference}', silentMode {silentMode}")

        ' A null, empty or whitespace-only reference returns 0 without a database call.
        If String.IsNullOrWhiteSpace(externalReference) Then
            ExitMethod2(DebugMode.Normal, "No externalReference supplied")
            Return 0
        End If

        Try
            Using cn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                ' TOP 1 with ORDER BY MediaId picks the lowest id when several items share the
                ' reference.
                Dim sql As String = "SELECT TOP 1 MediaID FROM Media WHERE Media.ExternalReference=@ExternalReference ORDER BY MediaId"

                Using cm As New SqlClient.SqlCommand(sql, cn)
                    cm.Parameters.AddWithValue("@externalReference", externalReference)

                    Try
                        Dim result As Object = cm.ExecuteScalar

                        ' ExecuteScalar gives Nothing when no row matches.
                        If result Is Nothing Then
                            ExitMethod2(DebugMode.Normal, "not found")
                            Return 0
                        End If

                        ExitMethod2(DebugMode.Normal, CStr(result & ""))
                        Return CInt(result)
                    Catch ex As Exception
                        ReportError($"reading the media id for Media item with external reference '{externalReference}'", ex, silentMode)
                        ExitMethod2(DebugMode.Normal, "Failed")
                        ' A failed read also returns 0, the same value as "not found"; only
                        ' lookupFailed tells the two apart.
                        lookupFailed = True
                        Return 0
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ReportError($"opening a connection to the database to read the  media id for Media item with external reference '{externalReference}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "failed")
            lookupFailed = True
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' gets an external reference for the item that is not used by any other media item
    ''' </summary>
    Public Function GetSuggestedUniqueExternalReference(ByVal item As MediaItem) As String
        ' A null item returns Nothing without any lookup.
        If item Is Nothing Then
            Return Nothing
        End If

        Dim baseReference As String = item.GetSuggestedExternalReference
        Dim suffix As Integer = 0
        Dim candidate As String = baseReference

        ' Candidates are the base reference, then base-1 up to base-10000, each costing one
        ' database lookup. For example, if "ABC" and "ABC-1" belong to other items, "ABC-2" is
        ' returned.
        While suffix <= 10000
            ' silentMode is True, so lookup errors are only logged. A failed lookup returns
            ' Nothing, because the candidate cannot be confirmed as free.
            Dim lookupFailed As Boolean = False
            Dim foundMediaId As Integer = _MyriadDatabase.Media.FindMediaIdByExternalReference(candidate, True, lookupFailed)
            If lookupFailed Then
                Return Nothing
            End If

            If foundMediaId = 0 Then
                Return candidate
            End If

            ' The item's own reference counts as free. Only the lowest MediaId holding a candidate
            ' is compared, because the lookup returns just that one.
            If foundMediaId = item.MediaId Then
                Return candidate
            End If

            suffix += 1
            candidate = baseReference & "-" & ToInvariantString(suffix)
        End While

        ' Reached only when all 10001 candidates belong to other items.
        Return Nothing
    End Function

    ''' <summary>
    ''' reads the scheduling information for a specific mediaId, broken down by stationid
    ''' This is a read only function, for display purposes only, NOT to be saved to the database
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="stationId">optional station id to filter to, null for all station ids</param>
    Public Function ReadItemScheduling(ByVal mediaId As Integer, ByVal stationId As Integer?, ByVal silentMode As Boolean) As Dictionary(Of Integer, MediaItemScheduling)
        If DebugLogReadMediaCalls Then EnterMethod(DebugMode.Maximum, mediaId.ToString)

        If IsMediaIdValid(mediaId) = False Then
            If DebugLogReadMediaCalls Then ExitMethod(DebugMode.Maximum, "Invalid MediaId")
            Return Nothing
        End If

        Try
            Using cn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Dim sql As New StringBuilder("SELECT [MediaId]
,[StationId]
,[SchedulingItemType]
,[NumericValue]
,[NumericIntValue1]
,[NumericIntValue2]
,[NumericIntValue3]
,[NumericIntValue4]
,[NumericIntValue5]
,[NumericIntValue6]
,[NumericIntValue7]
,[StringValue] From MediaScheduling")

                With sql
                    .Append(" WHERE MediaId=@MediaId")
                    ' With stationId Nothing, the filter and its parameter are both left out, so
                    ' every station's rows are read.
                    If stationId.HasValue Then
                        .Append(" AND StationId=@StationId")
                    End If
                    ' The grouping loop below depends on this ordering. A new MediaItemScheduling
                    ' starts whenever StationId changes. Unordered rows would repeat a station,
                    ' and result.Add would throw on the duplicate key, which the catch turns into
                    ' Nothing.
                    .Append(" ORDER BY StationId")
                End With

                Using cm As New SqlClient.SqlCommand(sql.ToString, cn)
                    With cm.Parameters
                        .Add("@MediaId", SqlDbType.Int).Value = mediaId
                        If stationId.HasValue Then
                            .Add("@StationId", SqlDbType.Int).Value = stationId.Value
                        End If
                    End With

                    Try
                        Using reader As SqlDataReader = ExecuteReaderRetry(cm, 5, 250)
                            Dim result As New Dictionary(Of Integer, MediaItemScheduling)
                            Dim item As MediaItemScheduling = Nothing

                            While reader.Read
                                Dim itemStationId As Integer = SafeItem(Of Integer)(reader, "StationId", 0)

                                ' Relies on the StationId ordering. A row for the same station as
                                ' the previous row extends the current entry.
                                If item Is Nothing OrElse item.StationId <> itemStationId Then
                                    item = New MediaItemScheduling(itemStationId)
                                    result.Add(itemStationId, item)
                                End If

                                With item
                                    ' Only General rows set values. Rows of other types still
                                    ' create the station's entry, leaving it at its defaults.
                                    Select Case SafeItem(Of MediaItemScheduling.SchedulingItemTypeEnum)(reader, "SchedulingItemType", MediaItemScheduling.SchedulingItemTypeEnum.None)
                                        Case MediaItemScheduling.SchedulingItemTypeEnum.General

                                            ' Any nonzero NumericValue inhibits scheduling.
                                            .SchedulingInhibited = SafeItem(Of Integer)(reader, "NumericValue", 0) <> 0

                                            ' Columns NumericIntValue1 to NumericIntValue7 feed
                                            ' DayHourRestrictions(1) to DayHourRestrictions(7).
                                            ' The index starts at 1, not 0.
                                            For i As Integer = 1 To 7
                                                .DayHourRestrictions(i).SetDayHourRestrictionValue(SafeItem(Of Integer)(reader, "NumericIntValue" & ToInvariantString(i), 0))
                                            Next

                                    End Select

                                End With
                            End While

                            If DebugLogReadMediaCalls Then ExitMethod(DebugMode.Maximum)

                            ' A valid id with no scheduling rows gives an empty dictionary.
                            ' Nothing means an invalid id or a failure.
                            Return result
                        End Using

                    Catch ex As Exception
                        ReportError($"reading media item {mediaId}'s scheduling information from the Database", ex, silentMode)
                        If DebugLogReadMediaCalls Then ExitMethod(DebugMode.Maximum, "failed to read item")
                        Return Nothing
                    End Try
                End Using
            End Using

        Catch ex As Exception
            ReportError($"getting a connection to the database to read media item {mediaId}'s scheduling information", ex, silentMode)
            If DebugLogReadMediaCalls Then ExitMethod(DebugMode.Maximum, "Failed")
            Return Nothing
        End Try

    End Function

    Public Function ReadIdsInUse(ByVal firstId As Integer, ByVal lastId As Integer, ByVal hasContent As Boolean, ByVal silentMode As Boolean) As List(Of Integer)
        Return ReadIdsInUse(firstId, lastId, hasContent, Nothing, Nothing, silentMode)
    End Function

#End Region

End Class
