Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The IMedia reads of single items and ranges, the item cache behind them, the SELECT that every
''' media read shares, the search's SQL helpers and the folders and file names of an item's media
''' and images.
''' </summary>
Partial Public Class MyriadMedia

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Reading"

    <Obsolete("Consider using new ReadItem overload with attributesStationId parameter")>
    Public Function ReadItem(mediaId As Integer, Optional additionalInfo As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.None, Optional silentMode As Boolean = False, Optional useReadCache As Boolean = True) As MediaItem Implements IMedia.ReadItem
        Return ReadItem(mediaId, 0, additionalInfo, useReadCache, silentMode)
    End Function

    ''' <summary>The item as seen by a station, from the cache when allowed and fresh; Nothing when it cannot be read.</summary>
    Public Function ReadItem(mediaId As Integer, attributesStationId As Integer, additionalInfo As MediaItem.AdditionalInfoEnum, useReadCache As Boolean, silentMode As Boolean) As MediaItem Implements IMedia.ReadItem
        If Not IsMediaIdValid(mediaId) Then Return Nothing
        If Not useReadCache Then CacheRemove(mediaId)
        Return PrvReadItems(New List(Of Integer) From {mediaId}, attributesStationId, False, additionalInfo, Nothing, silentMode)?.FirstOrDefault
    End Function

    Public Function ReadItem(mediaId As Integer, silentMode As Boolean) As MediaItem Implements IMedia.ReadItem
        Return ReadItem(mediaId, 0, MediaItem.AdditionalInfoEnum.None, True, silentMode)
    End Function

    ''' <summary>The item with everything stored about it, read afresh from the database.</summary>
    Public Function ReadEntireItem(mediaId As Integer, silentMode As Boolean) As MediaItem Implements IMedia.ReadEntireItem
        Return ReadItem(mediaId, 0, MediaItem.AdditionalInfoEnum.Full, False, silentMode)
    End Function

    ''' <summary>
    ''' ReadItem off the calling thread; the result holds the item, or Nothing with a message when it
    ''' could not be read.
    ''' </summary>
    Public Async Function ReadItemAsync(mediaId As Integer, attributesStationId As Integer, additionalInfo As MediaItem.AdditionalInfoEnum, silentMode As Boolean) As Task(Of ObjectResult(Of MediaItem))
        Try
            Dim item = Await Task.Run(Function() ReadItem(mediaId, attributesStationId, additionalInfo, True, silentMode))
            If item Is Nothing Then Return New ObjectResult(Of MediaItem)(Nothing, $"Media item {mediaId} could not be read")
            Return New ObjectResult(Of MediaItem)(item)
        Catch ex As Exception
            Return New ObjectResult(Of MediaItem)(ex)
        End Try
    End Function

    ''' <summary>True for an id within the database's media id range.</summary>
    Public Function IsMediaIdValid(mediaId As Integer) As Boolean
        Return _MyriadDatabase.IsMediaIdValid(mediaId)
    End Function

    Public Async Function ReadItemsRangeAsync(firstMediaId As Integer, lastMediaId As Integer, attributesStationId As Integer, populateMissingSequences As Boolean, additionalInfo As MediaItem.AdditionalInfoEnum, silentMode As Boolean) As Task(Of MediaItems) Implements IMedia.ReadItemsRangeAsync
        Return Await Task.Run(Function() ReadItemsRange(firstMediaId, lastMediaId, attributesStationId, populateMissingSequences, additionalInfo, silentMode))
    End Function

    Public Async Function ReadItemsAsync(mediaIds As List(Of Integer), attributesStationId As Integer, populateMissingItems As Boolean, additionalInfo As MediaItem.AdditionalInfoEnum) As Task(Of ObjectResult(Of MediaItems)) Implements IMedia.ReadItemsAsync
        Try
            Dim items As MediaItems = Await Task.Run(Function() PrvReadItems(mediaIds, attributesStationId, populateMissingItems, additionalInfo, Nothing, True))
            If items Is Nothing Then Return New ObjectResult(Of MediaItems)(New MediaItems, "The media items could not be read")
            Return New ObjectResult(Of MediaItems)(items)
        Catch ex As Exception
            Return New ObjectResult(Of MediaItems)(New MediaItems, ex)
        End Try
    End Function

#End Region

#Region "Cache"

    ''' <summary>How long a read item is served from the cache.</summary>
    Private Shared ReadOnly CacheLifetime As TimeSpan = TimeSpan.FromSeconds(60)

    Private Class CachedItem
        Public MediaItem As MediaItem
        Public ReadUtc As Date
    End Class

    Private ReadOnly _ReadItemCache As New Dictionary(Of Tuple(Of Integer, Integer), CachedItem)

    ''' <summary>A copy of the cached item when it holds at least additionalInfo and is fresh; else Nothing.</summary>
    Private Function GetFromCache(mediaId As Integer, attributesStationId As Integer, additionalInfo As MediaItem.AdditionalInfoEnum) As MediaItem
        SyncLock _ReadItemCache
            Dim cached As CachedItem = Nothing
            If Not _ReadItemCache.TryGetValue(Tuple.Create(mediaId, attributesStationId), cached) Then Return Nothing
            If Date.UtcNow - cached.ReadUtc > CacheLifetime OrElse (cached.MediaItem.InformationLevel And additionalInfo) <> additionalInfo Then Return Nothing
            Return cached.MediaItem
        End SyncLock
    End Function

    ''' <summary>
    ''' Keeps a copy of an item as read for a station. A station of -1 means the item is about to
    ''' change: every cached copy of it is dropped instead.
    ''' </summary>
    Private Sub CacheAdd(item As MediaItem, attributesStationId As Integer)
        If item Is Nothing Then Return
        If attributesStationId < 0 Then
            CacheRemove(item.MediaId)
            Return
        End If
        SyncLock _ReadItemCache
            _ReadItemCache(Tuple.Create(item.MediaId, attributesStationId)) = New CachedItem With {.MediaItem = item.DeepCopy, .ReadUtc = Date.UtcNow}
        End SyncLock
    End Sub

    Private Sub CacheRemove(mediaId As Integer)
        SyncLock _ReadItemCache
            For Each key In _ReadItemCache.Keys.Where(Function(k) k.Item1 = mediaId).ToList
                _ReadItemCache.Remove(key)
            Next
        End SyncLock
    End Sub

    ''' <summary>Drops the items that are too old to be served.</summary>
    Private Sub CacheCleanup()
        SyncLock _ReadItemCache
            For Each key In _ReadItemCache.Where(Function(c) Date.UtcNow - c.Value.ReadUtc > CacheLifetime).Select(Function(c) c.Key).ToList
                _ReadItemCache.Remove(key)
            Next
        End SyncLock
    End Sub

#End Region

#Region "Artists"

    ''' <summary>
    ''' Finds the artist by name (the database compares without case) and stores the name as given,
    ''' so its case follows the latest writer, or adds the artist; returns the artist's id.
    ''' </summary>
    Private Shared ReadOnly InsertOrUpdateArtistsSql As XElement =
        <sql>
            DECLARE @ArtistId int = (SELECT TOP 1 ArtistId FROM [Artists] WHERE ArtistName=@ArtistName ORDER BY ArtistId)
            IF @ArtistId IS NULL
            BEGIN
                INSERT INTO [Artists] (ArtistName) VALUES (@ArtistName)
                SET @ArtistId = CAST(SCOPE_IDENTITY() AS int)
            END
            ELSE
                UPDATE [Artists] SET ArtistName=@ArtistName WHERE ArtistId=@ArtistId
            SELECT @ArtistId
        </sql>

#End Region

#Region "SQL"

    ''' <summary>
    ''' Appends the columns FillMediaItemFromReader reads and the FROM clause of the Media table with
    ''' its joins: the title, the artists and infos as XML, and, as additionalInfo asks, copyright,
    ''' note, per-station attribute, album and delete columns, then additionalFields. The station is
    ''' the command's @StationId.
    ''' </summary>
    Private Sub AddReadMediaSelectSql(sql As Text.StringBuilder, additionalInfo As MediaItem.AdditionalInfoEnum, additionalFields As List(Of String))
        sql.Append(" Media.*, ItemTitles.ItemTitle")
        sql.Append(", (SELECT Artists.ArtistName AS n, Artists.Verified AS v, Artists.ArtistId AS i FROM MediaArtists INNER JOIN Artists ON Artists.ArtistId = MediaArtists.ArtistId" &
                   " WHERE MediaArtists.MediaId = Media.MediaId ORDER BY MediaArtists.ArtistIndex FOR XML PATH('a'), ROOT('artists')) AS AllArtists")
        sql.Append(", (SELECT InfoType AS [@type], InfoIndex AS [@index], InfoState AS state, Value AS value, StringValue AS stringValue FROM MediaInfos" &
                   " WHERE MediaInfos.MediaId = Media.MediaId ORDER BY InfoType, InfoIndex FOR XML PATH('i'), ROOT('infos')) AS AllInfos")
        Dim withCopyright As Boolean = (additionalInfo And MediaItem.AdditionalInfoEnum.Copyright) <> 0
        If withCopyright Then
            sql.Append(", MediaCopyright.StartOffset, MediaCopyright.CopyrightTitle, MediaCopyright.Performer, MediaCopyright.RecordingNumber, MediaCopyright.RecordLabel," &
                       " MediaCopyright.ISRC, MediaCopyright.License, MediaCopyright.Composer, MediaCopyright.Lyricist, MediaCopyright.Publisher, MediaCopyright.Promoter," &
                       " MediaCopyright.Address, MediaCopyright.PRS, MediaCopyright.TotalDuration, MediaCopyright.MusicDuration, MediaCopyright.Custom1," &
                       " MediaCopyright.Custom2, MediaCopyright.Custom3, MediaCopyright.Custom4")
        End If
        If (additionalInfo And MediaItem.AdditionalInfoEnum.HasNotes) <> 0 Then
            sql.Append(", (SELECT TOP 1 Reference FROM MediaNotes WHERE MediaNotes.MediaId = Media.MediaId) AS FirstNoteReference")
        End If
        sql.Append(", (SELECT StationId AS s, AttributeType AS t, AttributeIndex AS i, AttributeNumber AS n, AttributeLevel AS l FROM MediaAttributes" &
                   " WHERE MediaAttributes.MediaId = Media.MediaId AND MediaAttributes.StationId = @StationId FOR XML PATH('a'), ROOT('attributes')) AS PerStationAttrs")
        sql.Append($", (SELECT AttributeIndex AS i, AttributeNumber AS n, AttributeLevel AS l FROM MediaAttributes WHERE MediaAttributes.MediaId = Media.MediaId" &
                   $" AND MediaAttributes.StationId = @StationId AND MediaAttributes.AttributeType = {CInt(AttributeTypeInfo.AttributesTypeEnum.Categories)} FOR XML PATH('a'), ROOT('categories')) AS PerStationCategories")
        sql.Append(", Albums.AlbumTitle")
        Dim withNotes As Boolean = (additionalInfo And MediaItem.AdditionalInfoEnum.LoadMNNotes) <> 0
        If additionalFields IsNot Nothing Then
            For Each field In additionalFields
                sql.Append(", ").Append(field)
            Next
        End If
        sql.Append(" FROM Media LEFT OUTER JOIN ItemTitles ON Media.ItemTitleId = ItemTitles.ItemTitleId")
        sql.Append(" LEFT OUTER JOIN Albums ON Media.AlbumId = Albums.AlbumId")
        If withCopyright Then sql.Append(" LEFT OUTER JOIN MediaCopyright ON Media.MediaId = MediaCopyright.MediaId")
        If withNotes Then sql.Append(" LEFT OUTER JOIN MediaNotes MN ON Media.MediaId = MN.MediaId")
        sql.Append(" ")
    End Sub

    ''' <summary>Adds a condition to a list of conditions, joined with joiner after the first.</summary>
    Private Shared Sub ConcatSql(ByRef sql As String, joiner As String, condition As String)
        sql = If(sql > "", sql & " " & joiner & condition, condition)
    End Sub

    ''' <summary>
    ''' When use is set, appends (after joiner) a match of column against value anywhere in it, or,
    ''' when value is empty, a test that the column is empty. The value goes in parameterName, added
    ''' to parameters unless that is Nothing (it is already there).
    ''' </summary>
    Private Shared Sub AddParamSqlWithNullNVarchar(use As Boolean, ByRef sql As String, column As String, parameterName As String, value As String, parameters As List(Of SqlParameter), joiner As String)
        If Not use Then Return
        If Not parameterName.StartsWith("@") Then parameterName = "@" & parameterName
        If String.IsNullOrEmpty(value) Then
            sql &= $"{joiner}({column} IS NULL OR {column} = '')"
        Else
            sql &= $"{joiner}({column} LIKE {parameterName})"
            parameters?.Add(New SqlParameter(parameterName, SqlDbType.NVarChar) With {.Value = "%" & value & "%"})
        End If
    End Sub

    ''' <summary>When use is set, adds a date condition on column: between, before or after the dates, or no date.</summary>
    Private Shared Sub AddDateSearchSql(use As Boolean, ByRef sql As String, dateType As SearchMediaParams.DateSearchTypeEnum, column As String, startUtc As Date, endUtc As Date, parameters As List(Of SqlParameter))
        If Not use Then Return
        Dim startName As String = $"@{column}Start", endName As String = $"@{column}End"
        Select Case dateType
            Case SearchMediaParams.DateSearchTypeEnum.None
                ConcatSql(sql, "AND", $" (Media.{column} IS NULL)")
                Return
            Case SearchMediaParams.DateSearchTypeEnum.Before
                ConcatSql(sql, "AND", $" (Media.{column} < {startName})")
            Case SearchMediaParams.DateSearchTypeEnum.After
                ConcatSql(sql, "AND", $" (Media.{column} > {startName})")
            Case Else
                ConcatSql(sql, "AND", $" (Media.{column} BETWEEN {startName} AND {endName})")
                parameters.Add(New SqlParameter(endName, SqlDbType.DateTime) With {.Value = endUtc})
        End Select
        parameters.Add(New SqlParameter(startName, SqlDbType.DateTime) With {.Value = startUtc})
    End Sub

#End Region

#Region "Files"

    ''' <summary>The title (name without extension) every file of an item starts with: its id, five digits at least.</summary>
    Public Shared Function GetMediaItemFileTitle(mediaId As Integer) As String
        Return mediaId.ToString("00000")
    End Function

    ''' <summary>
    ''' The folder an item's files of a kind are in: its media location (by the range of its id),
    ''' which also holds its originals and its Recycle folder, the Images folder within it, or the
    ''' local cache.
    ''' </summary>
    Public Function GetMediaItemBasePath(mediaId As Integer, Optional locationType As DataLocations.LocationTypeEnum = DataLocations.LocationTypeEnum.Main) As String
        Dim locations = _MyriadDatabase.FileLocations
        If locations Is Nothing Then Return ""
        Select Case locationType
            Case DataLocations.LocationTypeEnum.Local, DataLocations.LocationTypeEnum.LocalCache
                Return If(locations.GetMediaItemBaseLocation(mediaId, DataLocations.LocationTypeEnum.Local), "")
            Case DataLocations.LocationTypeEnum.Private, DataLocations.LocationTypeEnum.ManageImageLocation
                Return Path.Combine(locations.GetMediaItemBaseLocation(mediaId, DataLocations.LocationTypeEnum.Media), "Images")
            Case Else
                Return locations.GetMediaItemBaseLocation(mediaId, DataLocations.LocationTypeEnum.Media)
        End Select
    End Function

    ''' <summary>The file an item's audio of a format is kept in.</summary>
    Public Function GetItemFilename(mediaId As Integer, formatType As AudioFormat.FormatTypeEnum) As String Implements IMedia.GetItemFilename
        Return Path.Combine(GetMediaItemBasePath(mediaId), GetMediaItemFileTitle(mediaId) & "." & AudioFormat.GetAudioFileExtension(formatType))
    End Function

    ''' <summary>
    ''' The files of an item in a kind of folder (All: the media and images folders):
    ''' every file of its title, or only its media files (named just by the title).
    ''' </summary>
    Public Function GetMediaItemFiles(mediaId As Integer, Optional locationType As DataLocations.LocationTypeEnum = DataLocations.LocationTypeEnum.Main, Optional allFiles As Boolean = True) As List(Of String)
        Dim title As String = GetMediaItemFileTitle(mediaId)
        Dim folders As IEnumerable(Of String) = If(locationType = DataLocations.LocationTypeEnum.All,
            {GetMediaItemBasePath(mediaId), GetMediaItemBasePath(mediaId, DataLocations.LocationTypeEnum.Private)},
            {GetMediaItemBasePath(mediaId, locationType)})
        Dim files As New List(Of String)
        For Each folder In folders.Where(Function(f) f > "" AndAlso Directory.Exists(f))
            files.AddRange(Directory.GetFiles(folder, title & If(allFiles, "*", ".*")))
        Next
        Return files
    End Function

    ''' <summary>
    ''' Copies an item's files from one folder to another under a new title: every file whose name
    ''' starts with the title (copyAllFiles), or only the title's media files (title.ext). Existing
    ''' files are overwritten. False (after reporting) when a file could not be copied.
    ''' </summary>
    Private Function CopyItemFiles(sourceFolder As String, destFolder As String, sourceTitle As String, destTitle As String, silentMode As Boolean, progress As ProgressItem, copyAllFiles As Boolean) As Boolean
        Dim files As String() = Directory.GetFiles(sourceFolder, sourceTitle & If(copyAllFiles, "*", ".*"))
        For index As Integer = 0 To files.Length - 1
            Dim fileName As String = Path.GetFileName(files(index))
            Dim destination As String = Path.Combine(destFolder, destTitle & fileName.Substring(sourceTitle.Length))
            If progress IsNot Nothing Then
                progress.Caption = $"Copying '{fileName}'"
                progress.Progress = 100 * index / files.Length
            End If
            Try
                File.Copy(files(index), destination, True)
            Catch ex As Exception
                ___BRDebug.ReportError($"copying '{files(index)}' to '{destination}'", ex, silentMode)
                Return False
            End Try
        Next
        If progress IsNot Nothing Then progress.Progress = 100
        Return True
    End Function

    ''' <summary>The file of an item's image (numbered from 1) or of one of its thumbnails.</summary>
    Public Function GetMediaItemImageFilename(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, Optional imageNumber As Integer = 1, Optional imageType As MediaImage.ImageTypeEnum = MediaImage.ImageTypeEnum.Standard) As String
        Dim suffix As String = ""
        Select Case imageType
            Case MediaImage.ImageTypeEnum.SmallThumbNail
                suffix = "-s"
            Case MediaImage.ImageTypeEnum.MediumThumbnail
                suffix = "-m"
        End Select
        Dim extension As String = If(_MyriadDatabase.DatabaseSettings?.Media.DefaultImageFileExtension, "jpg")
        Return Path.Combine(GetMediaItemBasePath(mediaId, locationType), $"{GetMediaItemFileTitle(mediaId)}-{imageNumber}{suffix}.{extension}")
    End Function

#End Region

End Class
