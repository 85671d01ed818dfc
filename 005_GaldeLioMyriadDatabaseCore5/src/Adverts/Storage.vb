' Reads and writes advert data in the database: the dated lines that schedule each advert per
' station, the advertisers taken from artists linked to advert media, and the rejected items of
' tested breaks. Storage keeps one MyriadDatabase reference, set through the constructor or the
' property, and most methods open their own connections through it, so that reference must be set
' before they run. Reading flows from ReadAdvertsDisplayAsync into ReadAdvertsAsync, which runs a
' media search and calls ReadAllAdvertLinesAsync once per result, then filters the adverts into
' view models by date selection. WriteAdvertLinesAsync saves a media item's lines by deleting,
' updating and inserting inside one transaction scope, and CopyAdvertLinesToStationsAsync
' duplicates one station's lines onto others.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.IMedia
Imports GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading.Tasks
Imports System.Transactions

Namespace Adverts
''' <summary>
''' Handles all aspects of Advert storage
''' </summary>

Public Class Storage
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' In this class the event is raised from the MyriadDatabase setter, through
    ''' NotifyPropertyChanged.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Detail level passed to Media.ReadItem when ReadAdvertAsync loads a single advert's media
    ''' item.
    ''' </summary>
    Private Const ITEMALLADDITIONALINFO As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.Full

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Assigns through the property rather than the field, so the change notification runs, though
    ''' no handler can be attached yet at construction.
    ''' </summary>
    Public Sub New(database As MyriadDatabase)
        MyriadDatabase = database
    End Sub
    ''' <summary>
    ''' Leaves MyriadDatabase as Nothing; the property must be set before calling any method that
    ''' reaches _MyriadDatabase, such as ReadAllAdvertisersAsync, which dereferences it directly.
    ''' </summary>
    Public Sub New()
    End Sub


    Private _MyriadDatabase As MyriadDatabase
    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' While the field is Nothing, any assignment, even of Nothing, is stored and raises
            ' the notification; otherwise Equals decides whether anything changes.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged(NameOf(Me.MyriadDatabase))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so committing or rolling back belongs to
    ''' the caller. The empty check comes before the connection check, so a break with no rejected
    ''' items succeeds even when no connection is passed.
    ''' </summary>
    Friend Function WriteBreakTestedRejectedItems(item As AdvertSchedulerBreak, connection As SqlConnection, transaction As SqlTransaction) As MyriadCore5.Connections.Responses.BooleanResult

        EnterMethod2(DebugMode.Maximum, "")

        If item Is Nothing Then
            ExitMethod2(DebugMode.Maximum, "No LogItem Supplied")
            Return New MyriadCore5.Connections.Responses.BooleanResult(False, "No LogItem Supplied")
        End If

        If item.RejectedItems Is Nothing OrElse item.RejectedItems.Count = 0 Then
            ExitMethod2(DebugMode.Maximum, "Completed - item has no RejectedItems")
            Return New MyriadCore5.Connections.Responses.BooleanResult(True)
        End If

        If connection Is Nothing Then
            ExitMethod2(DebugMode.Maximum, "No connection supplied")
            Return New MyriadCore5.Connections.Responses.BooleanResult(False, "No connection supplied")
        End If


        '3rd March 2018 : we must put thye LogSequenceBase here - as assigning it at the item level results in a mismatch.
        With item
            ' Each rejected item takes the break's UTC reference date, and its LogSequenceBase is
            ' computed from that same date just before writing, so the stored pair cannot
            ' disagree.
            For Each rejs In .RejectedItems
                rejs.ReferenceDateUtc = item.BreakReferenceDateUtc
                rejs.LogSequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(rejs.ReferenceDateUtc)
            Next
        End With

        ' The result from WriteRejectedItems is returned unchanged, so its success flag and
        ' message reach the caller as they are.
        Dim result = MyriadDatabase.WriteRejectedItems(item.RejectedItems, connection, transaction)
        ExitMethod2(DebugMode.Maximum, "")
        Return result

    End Function

#Region "Advert Lines - both the object itself, and the venue to show collisions"

    ''' <summary>
    ''' Copies all AdvertLines to a selection of stations except the selected one by Adding them....possibly to the source station if the adverts are still hot!
    ''' </summary>
    ''' <param name="database"></param>
    ''' <param name="sourceStation"></param>
    ''' <param name="destStations"></param>
    Public Async Function CopyAdvertLinesToStationsAsync(database As MyriadDatabase, sourceStation As StationInfo, destStations As List(Of StationInfo), multiProgress As ProgressClass,
                                                        silentMode As Boolean) As Task(Of Boolean)
        ' Returns False without touching the database when the database argument, the source
        ' station or the destination list is missing; the reads and inserts below go through the
        ' MyriadDatabase property, not through the database argument.
        EnterMethod2(DebugMode.Normal, "")

        If database Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No DB object")
            Return False
        End If
        If sourceStation Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No source Station")
            Return False
        End If
        If HasItems(destStations) = False Then
            ExitMethod2(DebugMode.Normal, "No dest Stations")
            Return False
        End If

        If multiProgress IsNot Nothing Then
            multiProgress.CurrentActionCaption = $"Reading Adverts from '{sourceStation.StationName}' "
        End If

        Try

            ' All source lines are read into memory and their connection is closed before any
            ' insert starts. Reference is not read, so each insert creates a new row with its own
            ' identity value.
            Dim advertLines As New List(Of AdvertLine)
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Using cmd As New SqlCommand("SELECT * FROM [AdvertLines] WHERE [StationId] = @StationId", conn)
                    cmd.Parameters.AddWithValue("@StationId", sourceStation.StationId)
                    Using rdr = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)
                        Do While Await rdr.ReadAsync
                            ' These columns are read without SafeItem, so a database NULL in any
                            ' of them makes the assignment throw; the outer Catch reports it and
                            ' the method returns False. IgnoreAndPopulate fills Settings
                            ' properties missing from the JSON with their declared defaults.
                            Dim lin As New AdvertLine With {
                                .AllowAdvertCollisions = rdr("AllowAdvertCollisions"),
                                .AllowContactCollisions = rdr("AllowContactCollisions"),
                                .EndDateUtc = rdr("EndDateUtc"),
                                .StartDateUtc = rdr("StartDateUtc"),
                                .MediaId = rdr("MediaId"),
                                .Settings = JsonConvert.DeserializeObject(Of AdvertLineSettings)(DatabaseFn.SafeItem(rdr, "Settings", ""), New JsonSerializerSettings() With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate}),
                                .TailMediaId = rdr("TailMediaId")
                                }
                            advertLines.Add(lin)
                        Loop
                    End Using
                End Using
            End Using

            ' A source station with no lines counts as a successful copy.
            If advertLines.HasItems = False Then
                ExitMethod2(DebugMode.Normal, "")
                Return True
            End If
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                ' Every destination receives every source line, each as its own INSERT with no
                ' transaction, so an exception part way leaves the rows already inserted in place.
                For Each dest In destStations
                    Dim newline As AdvertLine
                    For Each line As AdvertLine In advertLines
                        newline = line
                        newline.StationId = dest.StationId
                        Using cmd As New SqlCommand("INSERT INTO [AdvertLines] (MediaId,StationId,StartDateUtc,EndDateUtc,Settings,AllowContactCollisions,AllowAdvertCollisions,TailMediaId) 
                                                    VALUES (@MediaId,@StationId,@StartDateUtc,@EndDateUtc,@Settings,@AllowContactCollisions,@AllowAdvertCollisions,@TailMediaId)", conn)
                            cmd.Parameters.AddWithValue("@MediaId", newline.MediaId)
                            cmd.Parameters.AddWithValue("@StationId", newline.StationId)
                            cmd.Parameters.AddWithValue("@StartDateUtc", newline.StartDateUtc)
                            cmd.Parameters.AddWithValue("@EndDateUtc", newline.EndDateUtc)
                            cmd.Parameters.AddWithValue("@Settings", JsonConvert.SerializeObject(newline.Settings))
                            cmd.Parameters.AddWithValue("@AllowContactCollisions", newline.AllowContactCollisions)
                            cmd.Parameters.AddWithValue("@AllowAdvertCollisions", newline.AllowAdvertCollisions)
                            cmd.Parameters.AddWithValue("@TailMediaId", newline.TailMediaId)
                            Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                            If multiProgress IsNot Nothing Then
                                multiProgress.CurrentActionCaption = $"Copying Adverts from '{sourceStation.StationName}' "
                                ' Progress is counted per destination and restarts for each one;
                                ' with 4 lines it reports 25, 50, 75 and 100 for every
                                ' destination.
                                multiProgress.CurrentActionProgress = (100 * ((advertLines.IndexOf(line) + 1) / advertLines.Count))
                            End If
                        End Using
                    Next
                Next
            End Using
            ExitMethod2(DebugMode.Normal, "")
            Return True
        Catch ex As Exception
            ' Any exception from reading or inserting is reported, shown or not according to
            ' silentMode, and control falls through to return False.
            ReportError($"copying the AdvertLines from '{sourceStation.StationName}' to other stations", ex, silentMode)
        End Try
        ExitMethod2(DebugMode.Normal, "")
        Return False
    End Function


    ''' <summary>
    ''' Reads in all Advertisers from the database as a list - as they are not stored anywhere (except as Artists)
    ''' </summary>
    ''' <returns></returns>
    Public Async Function ReadAllAdvertisersAsync() As Task(Of ObjectResult(Of List(Of Advertiser)))
        ' Advertisers are the distinct artist name and id pairs linked to media of the advert item
        ' type, sorted by name. Because the INNER JOIN to Artists follows the LEFT JOIN, media
        ' with no artist link yield no rows.
        Dim advertisers As List(Of Advertiser)
        Try
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                ' A missing connection returns an error result instead of throwing.
                If conn Is Nothing Then
                    Return New ObjectResult(Of List(Of Advertiser))("No connection to the database", Nothing)
                End If


                ' Each nested Try wraps one stage with its own message; all of them report
                ' silently and return the message together with the exception.
                Try
                    Dim strSQL As New StringBuilder("SELECT DISTINCT [ArtistName], [Artists].[ArtistId] FROM [Media] 
LEFT JOIN [MediaArtists] ON [Media].[MediaId] = [MediaArtists].[MediaId] 
INNER JOIN [Artists] ON [MediaArtists].[ArtistId] = [Artists].[ArtistId] 
WHERE [Media].[ItemType] = @ItemType")

                    strSQL.Append(" ORDER BY ArtistName")
                    Using cmd As New SqlCommand(strSQL.ToString, conn)

                        cmd.Parameters.AddWithValue("@ItemType", MyriadItemTypes.Adverts)

                        Try
                            advertisers = New List(Of Advertiser)

                            Using reader = Await cmd.ExecuteReaderAsync
                                Dim Advertiser As Advertiser
                                Do While Await reader.ReadAsync
                                    Advertiser = New Advertiser
                                    With Advertiser.AdvertiserInfo
                                        .ArtistName = DatabaseFn.SafeItem(reader, "ArtistName", "")
                                        ' SafeItem gives "" and 0 in place of NULL values.
                                        .ArtistId = DatabaseFn.SafeItem(reader, "ArtistId", 0)
                                    End With
                                    advertisers.Add(Advertiser)
                                Loop
                            End Using
                        Catch ex As Exception
                            Dim errorMessage = ReportError("reading the Advertisers from the database", ex, True)
                            Return New ObjectResult(Of List(Of Advertiser))(errorMessage, ex)
                        End Try
                    End Using
                Catch ex As Exception
                    Dim errorMessage = ReportError("creating a SQL Command to read the Advertisers from the database", ex, True)
                    Return New ObjectResult(Of List(Of Advertiser))(errorMessage, ex)
                End Try
            End Using
        Catch ex As Exception
            Dim errorMessage = ReportError("opening a connection to the database to read the Advertisers", ex, True)
            Return New ObjectResult(Of List(Of Advertiser))(errorMessage, ex)
        End Try
        ' Reached only when the reader loop has finished, so advertisers is assigned at this
        ' point.
        Return New ObjectResult(Of List(Of Advertiser))(advertisers)

    End Function

    ''' <summary>
    ''' With readMediaItem False, MediaItem stays unset, so the Advertiser is not filled either.
    ''' When the artist list exists but is empty, FirstOrDefault gives Nothing and the Advertiser is
    ''' created with no info.
    ''' </summary>
    Public Async Function ReadAdvertAsync(ByVal mediaId As Integer, ByVal stationId As Integer?, ByVal readMediaItem As Boolean, silentMode As Boolean) As Task(Of Advert)
        Dim thisAdvert = New Advert
        If readMediaItem Then
            thisAdvert.MediaItem = _MyriadDatabase.Media.ReadItem(mediaId, stationId, ITEMALLADDITIONALINFO, False, silentMode)
        End If
        thisAdvert.MediaId = mediaId
        thisAdvert.Lines = Await ReadAllAdvertLinesAsync(mediaId, stationId, silentMode)
        If thisAdvert.MediaItem?.Artists IsNot Nothing Then
            thisAdvert.Advertiser = New Advertiser With {.AdvertiserInfo = thisAdvert.MediaItem?.Artists.FirstOrDefault}
        End If
        Return thisAdvert
    End Function

    ''' <summary>
    ''' Builds a media search limited to the advert item type that ignores date and hour
    ''' restrictions, then reads each hit's lines for the attributes station and sorts the result.
    ''' </summary>
    Public Async Function ReadAdvertsAsync(ByVal params As ReadAdvertsParams, ByVal silentMode As Boolean) As Task(Of List(Of Advert))

        Dim searchParams = New SearchMediaParams()

        Dim searchResults As IMedia.SearchMediaResults

        Dim theAdverts = New List(Of Advert)

        If params.UseMediaRange Then
            ' Both ends of the media range go through ToRange with the bounds 1 and MaxMediaId
            ' before being used as overrides.
            searchParams.OverrideFirstMediaId = ToRange(params.StartMediaId, 1, _MyriadDatabase.MaxMediaId)
            searchParams.OverrideLastMediaId = ToRange(params.EndMediaId, 1, _MyriadDatabase.MaxMediaId)
        End If

        searchParams.AttributesStationId = params.AttributesStationId
        searchParams.UseItemType = True
        searchParams.ItemType = MediaItemTypes.Adverts
        searchParams.ForceItemTypes = New MediaItemTypes() {MediaItemTypes.Adverts}.ToList
        searchParams.BypassDateHourRestrictions = True
        searchParams.AdditionalInfo = params.AdditionalInfo
        searchParams.SearchItemTypeAdverts = True
        searchParams.SearchItemTypeLinks = False
        searchParams.SearchItemTypeOthers = False
        searchParams.SearchItemTypeSongs = False

        'we search for Artists - which are Advertisers
        If params.UseAdvertiserName Then
            ' VB treats a Nothing string as "", so only a non-empty name passes; unlike the title
            ' test below, a whitespace-only name still passes.
            If params.AdvertiserName > "" Then
                searchParams.ArtistName = params.AdvertiserName
                ' Advanced mode is switched on only when a name or title filter is actually
                ' applied.
                searchParams.AdvancedMode = True
                searchParams.SearchArtistName = True
            End If
        End If

        If params.UseTitle Then
            If Not String.IsNullOrWhiteSpace(params.Title) Then
                searchParams.ItemTitle = params.Title
                searchParams.AdvancedMode = True
                searchParams.SearchItemTitle = True
            End If
        End If

        If params.UseCategory Then
            searchParams.UseCategory = True
            searchParams.Category = params.CategoryNumber
        End If

        searchResults = Await _MyriadDatabase.Media.SearchMediaAsync(searchParams)
        For Each result In searchResults.Items
            ' The category is checked again here against the result's first category attribute for
            ' the attributes station; with category 3 requested and a first attribute of 5, the
            ' item is skipped even though the search returned it.
            Dim category = result.GetFirstAttribute(params.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category)
            If searchParams.UseCategory AndAlso category <> searchParams.Category Then
                Continue For
            End If
            ' Each advert opens its own connection here, and lines can come back as Nothing when
            ' that read fails.
            Dim lines = Await ReadAllAdvertLinesAsync(result.MediaId, params.AttributesStationId, silentMode)
            Dim thisAdvert As New Advert With {
                    .MediaId = result.MediaId,
                    .MediaItem = result,
                    .Lines = lines
                }
            ' The advertiser gets a new ArtistInfo holding only the id and name of the first
            ' artist.
            Dim advertiserInfo = result.Artists.FirstOrDefault
            If advertiserInfo IsNot Nothing Then
                thisAdvert.Advertiser = New Advertiser With {.AdvertiserInfo = New ArtistInfo(advertiserInfo.ArtistId, advertiserInfo.ArtistName)}
            End If
            theAdverts.Add(thisAdvert)
        Next

        ' Otherwise adverts are ordered by their first line's start date, the earliest since lines
        ' come back sorted by StartDateUtc, then by MediaId; adverts with no lines have a Nothing
        ' key and sort ahead of dated ones.
        If theAdverts.Count = 0 Then Return theAdverts

        'now sort by starting date
        Return theAdverts.OrderBy(Function(ad) ad.Lines?.FirstOrDefault?.StartDateUtc).ThenBy(Function(ad) ad.MediaId).ToList

    End Function

    ''' <summary>
    ''' Returns Nothing when no connection can be opened or the command fails to build; a failure
    ''' while reading rows is reported and the rows read so far are still returned.
    ''' </summary>
    Public Async Function ReadAllAdvertLinesAsync(ByVal mediaId As Integer, Optional ByVal stationId As Integer? = Nothing, Optional ByVal silentMode As Boolean = False) As Task(Of List(Of AdvertLine))
        Try
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                If conn Is Nothing Then
                    Return Nothing
                End If
                Try
                    Dim theList = New List(Of AdvertLine)
                    Dim strSQL As New StringBuilder("SELECT * FROM [AdvertLines] WHERE [MediaId]=@mediaId ")
                    Using cmd As New SqlCommand

                        cmd.Connection = conn
                        cmd.Parameters.AddWithValue("@mediaId", mediaId)

                        If stationId.HasValue Then
                            ' The stationId argument is converted to its attributes station id
                            ' before it filters the lines.
                            Dim stationAttributesId = _MyriadDatabase.GetStationAttributesId(stationId.Value)
                            strSQL.Append(" AND StationId=@stationId")
                            cmd.Parameters.AddWithValue("@stationid", stationAttributesId)
                        End If
                        strSQL.Append(" ORDER BY StartDateUtc")

                        cmd.CommandText = strSQL.ToString

                        Try

                            Using reader = Await cmd.ExecuteReaderAsync
                                Do While Await reader.ReadAsync
                                    ' IgnoreAndPopulate fills Settings properties missing from the
                                    ' stored JSON with their declared defaults.
                                    Dim settings = JsonConvert.DeserializeObject(Of AdvertLineSettings)(DatabaseFn.SafeItem(reader, "Settings", ""), New JsonSerializerSettings() With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
                                    Dim line As New AdvertLine With {
                                    .Reference = DatabaseFn.SafeItem(reader, "Reference", 0),
                                    .MediaId = DatabaseFn.SafeItem(reader, "MediaId", 0),
                                    .StationId = DatabaseFn.SafeItem(reader, "StationId", 0)
                                }
                                    Dim sd = DatabaseFn.SafeItem(reader, "StartDateUtc", DateTime.MinValue)
                                    ' SafeItem turns a NULL date into DateTime.MinValue, and in
                                    ' that case the line's date property is left at its default.
                                    If sd > DateTime.MinValue Then
                                        line.StartDateUtc = sd
                                    End If
                                    Dim ed = DatabaseFn.SafeItem(reader, "EndDateUtc", DateTime.MinValue)
                                    If ed > DateTime.MinValue Then
                                        line.EndDateUtc = ed
                                    End If
                                    line.Settings = settings
                                    line.Settings.WeekAssignment.CheckDaysAllExist()
                                    line.TailMediaId = DatabaseFn.SafeItem(reader, "TailMediaId", 0)
                                    ' The tail flag is derived from the id: a positive TailMediaId
                                    ' means a tail is used. The writers store 0 when the flag is
                                    ' off, so a save followed by a read keeps the two consistent.
                                    line.UseTailMediaItem = line.TailMediaId > 0
                                    line.AllowAdvertCollisions = DatabaseFn.SafeItem(reader, "AllowAdvertCollisions", False)
                                    line.AllowContactCollisions = DatabaseFn.SafeItem(reader, "AllowContactCollisions", False)
                                    theList.Add(line)
                                Loop
                            End Using
                        Catch ex As Exception
                            ' The error stops the loop, and execution continues to return the
                            ' partial list.
                            ReportError("reading the Advertiser from the database", ex, silentMode)
                        End Try

                    End Using

                    Return theList

                Catch ex As Exception
                    ReportError("creating a SQL Command to read the Advertiser from the database", ex, silentMode)
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            ReportError("opening a connection to the database to read the Advertiser", ex, silentMode)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the appropriate AdvertLines within a range of dates (for editing etc)
    ''' </summary>
    ''' <param name="params"></param>
    ''' <param name="progress"></param>
    ''' <returns></returns>
    Public Async Function ReadAdvertsDisplayAsync(stationId As Integer, params As ReadAdvertsParams, progress As ProgressClass, silentMode As Boolean) As Task(Of List(Of AdvertViewModel))

        Dim Adverts As List(Of Advert)
        ' Writes the attributes station id back into the caller's params object, and
        ' ReadAdvertsAsync then uses it for searching, category checks and line reads.
        params.AttributesStationId = MyriadDatabase.GetStationAttributesId(stationId)
        Adverts = Await ReadAdvertsAsync(params, silentMode)

        Dim theList As New List(Of AdvertViewModel)

        If Adverts IsNot Nothing Then
            For ax = 0 To Adverts.Count - 1
                Dim thisAdvert = Adverts.Item(ax)
                ' Except for Future, Old and Inactive, adverts with no lines are dropped before any view
                ' model is built.
                Select Case params.DateSearchType
                    Case AdvertLogDateTimeSelectionEnum.Future, AdvertLogDateTimeSelectionEnum.Old, AdvertLogDateTimeSelectionEnum.Inactive
                    Case Else
                        If thisAdvert.Lines Is Nothing OrElse thisAdvert.Lines.Count = 0 Then Continue For
                End Select

                ' The view model is built and filled from the database before date filtering, so
                ' models skipped by Continue For below are thrown away.
                Dim advertVM = New AdvertViewModel(thisAdvert)
                DbCoreShared.SetMediaItemViewModelFromDatabase(advertVM, _MyriadDatabase, stationId, params.AttributesStationId)

                ' Only the first line, the earliest-starting one, is tested, against local
                ' midnight converted to UTC. An exception in this block, such as calling First on
                ' an empty list, is swallowed and the view model is still added below with
                ' whatever status it had so far.
                Try
                    'only add them if they are within the time period
                    Select Case params.DateSearchType
                        ' Inactive keeps only adverts with no lines and marks them, skipping the
                        ' category and week checks.
                        Case AdvertLogDateTimeSelectionEnum.Inactive
                            'only add if no advertline
                            If thisAdvert.Lines.Count = 0 Then
                                'diff message to above
                                advertVM.SchedulingStatus = SchedulableStatusEnum.SchedulingNoAdvertLines
                                GoTo ShowMessage
                            Else
                                Continue For
                            End If
                        Case AdvertLogDateTimeSelectionEnum.Old
                            'only add if it is old already
                            If thisAdvert.Lines.First.EndDateUtc > Now.Date.ToUniversalTime Then Continue For
                        Case AdvertLogDateTimeSelectionEnum.Today
                            'only show those due to become old today
                            If thisAdvert.Lines.First.EndDateUtc < Now.Date.ToUniversalTime Then Continue For
                            If thisAdvert.Lines.First.StartDateUtc >= Now.Date.AddDays(1).AddSeconds(-1).ToUniversalTime Then Continue For
                        Case AdvertLogDateTimeSelectionEnum.Future
                            'only show those commencing tomow. or later
                            If thisAdvert.Lines.First.StartDateUtc > Now.Date.AddDays(1).AddSeconds(-1).ToUniversalTime Then GoTo ShowMessage
                            Continue For
                        ' All keeps every advert, giving a status to those with no lines or whose
                        ' first line does not cover today; only lines covering today go on to the
                        ' category and week checks. Its upper bound is midnight tomorrow, not
                        ' 23:59:59.
                        Case AdvertLogDateTimeSelectionEnum.All
                            If thisAdvert.Lines.Count = 0 Then
                                'diff message to above
                                advertVM.SchedulingStatus = SchedulableStatusEnum.SchedulingNoAdvertLines
                                GoTo ShowMessage
                            End If
                            If thisAdvert.Lines.First.EndDateUtc < Now.Date.ToUniversalTime Then
                                GoTo NotTama
                            ElseIf thisAdvert.Lines.First.StartDateUtc >= Now.Date.AddDays(1).ToUniversalTime Then
                                GoTo NotTama
                            Else
                                Exit Select
                            End If
' Reached only from the two GoTo statements above.
NotTama:
                            advertVM.SchedulingStatus = SchedulableStatusEnum.NotValidForToday
                            GoTo ShowMessage
                        ' Custom keeps any first line that overlaps the requested range; with a
                        ' range of the 1st to the 7th, a line running from the 6th to the 10th is
                        ' kept.
                        Case AdvertLogDateTimeSelectionEnum.Custom
                            If thisAdvert.Lines.First.EndDateUtc < params.StartDateUtc OrElse thisAdvert.Lines.First.StartDateUtc > params.EndDateUtc Then
                                Continue For
                            End If
                    End Select

                    ' A missing category attribute gives the held-category status and skips the
                    ' week check.
                    If advertVM.HasCategoryAttribute = False Then
                        advertVM.SchedulingStatus = SchedulableStatusEnum.InHeldCategory
                        GoTo ShowMessage
                    End If

                    ' Adverts with no first line or no week settings are still listed, marked as
                    ' having no requested plays.
                    If thisAdvert.Lines.FirstOrDefault Is Nothing OrElse thisAdvert.Lines.First.Settings.WeekAssignment.HasSettings = False Then
                        advertVM.SchedulingStatus = SchedulableStatusEnum.NoRequestedPlays
                    End If

                Catch ex As Exception

                End Try
' Every path that did not Continue For lands here. Progress is the share of all adverts processed,
' so skipped adverts do not move it.
ShowMessage:
                theList.Add(advertVM)
                If progress IsNot Nothing Then
                    progress.CurrentActionProgress = (((ax + 1) / Adverts.Count) * 100)
                End If
            Next
        End If

        Return theList


    End Function

    ''' <summary>
    ''' Makes the stored lines of a media item match the list: rows whose Reference is missing from
    ''' the list are deleted, listed lines with a Reference are updated, and lines with Reference 0
    ''' are inserted and receive their new Reference. Returns False when the database reference is
    ''' missing or any statement throws.
    ''' </summary>
    Public Async Function WriteAdvertLinesAsync(ByVal theMediaItem As MediaItem, ByVal lines As List(Of AdvertLine), ByVal silentMode As Boolean) As Task(Of Boolean)

        EnterMethod2(DebugMode.Normal, "")

        If _MyriadDatabase Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No database object")
            Return False
        End If


        ' All deletes, updates and inserts share this scope, and Complete is called only after
        ' every statement has run; an exception skips it.
        Using scope = DatabaseFn.CreateTransactionScope(IsolationLevel.ReadCommitted)
            Try

                Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                    Dim existingLineReferences As Integer()

                    If Not lines Is Nothing Then
                        ' A Reference above 0 marks a line that already exists in the table.
                        existingLineReferences = (From l In lines Where l.Reference > 0 Select l.Reference).ToArray
                    End If

                    Using cmd As New SqlCommand

                        cmd.Connection = conn
                        cmd.CommandText = "DELETE FROM [AdvertLines] WHERE [MediaId] = @MediaId"

                        If theMediaItem.ItemType = MediaItemTypes.Adverts AndAlso existingLineReferences.HasItems Then
                            ' For adverts with kept references, the delete spares those rows;
                            ' references 12 and 15 give "AND [Reference] NOT IN (12,15)".
                            ' Otherwise every line of the media item is deleted. The values are
                            ' integers formatted with the invariant culture and put directly into
                            ' the SQL.
                            cmd.CommandText &= " AND [Reference] NOT IN (" & Join((From r In existingLineReferences Select ToInvariantString(r)).ToArray, ",") & ")"
                        End If

                        cmd.Parameters.AddWithValue("@MediaId", theMediaItem.MediaId)
                        ' The affected row count is ignored, so deleting nothing is not an error.
                        If Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250) <> 0 Then
                            'completed ok
                        End If

                    End Using

                    'then write all lines again - we should be able to assume no idiot has duplicated lines
                    If lines.HasItems Then

                        ' Existing rows are matched by Reference alone; their MediaId and
                        ' StationId stay as stored.
                        Dim oldLines = (From al In lines Where al.Reference > 0)
                        For Each al In oldLines
                            Using cmd2 As New SqlCommand
                                cmd2.Connection = conn
                                cmd2.CommandText = "UPDATE [AdvertLines] SET  
                                                    StartDateUtc = @StartDate, 
                                                    EndDateUtc = @EndDate, 
                                                    Settings = @Settings, 
                                                    AllowAdvertCollisions = @AdvertColl,
                                                    AllowContactCollisions = @ContactColl,
                                                    TailMediaId = @TailMediaId 
                                                    WHERE Reference = @Reference"
                                With cmd2.Parameters
                                    .AddWithValue("@Reference", al.Reference)
                                    .AddWithValue("@MediaId", theMediaItem.MediaId)
                                    .AddWithValue("@StartDate", al.StartDateUtc)
                                    .AddWithValue("@EndDate", al.EndDateUtc)
                                    .AddWithValue("@Settings", JsonConvert.SerializeObject(al.Settings))
                                    .AddWithValue("@AdvertColl", al.AllowAdvertCollisions)
                                    .AddWithValue("@ContactColl", al.AllowContactCollisions)
                                    ' Stores 0 when the tail is switched off, matching the read
                                    ' path that derives UseTailMediaItem from TailMediaId > 0.
                                    .AddWithValue("@TailMediaId", If(al.UseTailMediaItem, al.TailMediaId, 0))
                                End With
                                If Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd2, 5, 250) <> 0 Then
                                    'ok
                                End If
                            End Using
                        Next

                        ' New lines keep their own StationId. SCOPE_IDENTITY returns the identity
                        ' created by this INSERT, and it is written back to the caller's object,
                        ' so saving the same list again updates that row instead of inserting
                        ' another.
                        For Each al In (From l In lines Where l.Reference = 0)
                            Using cmd3 As New SqlCommand
                                cmd3.Connection = conn
                                cmd3.CommandText = "INSERT INTO [AdvertLines] (MediaId,StationId,StartDateUtc,EndDateUtc,Settings,AllowContactCollisions,AllowAdvertCollisions,TailMediaId) VALUES "
                                cmd3.CommandText &= "(@MediaId,@StationId,@StartDate,@EndDate,@Settings,@ContactColl,@AdvertColl,@TailMediaId);"
                                cmd3.CommandText &= "SELECT SCOPE_IDENTITY();"
                                With cmd3.Parameters
                                    .AddWithValue("@MediaId", theMediaItem.MediaId)
                                    .AddWithValue("@StationId", al.StationId)
                                    .AddWithValue("@StartDate", al.StartDateUtc)
                                    .AddWithValue("@EndDate", al.EndDateUtc)
                                    .AddWithValue("@Settings", JsonConvert.SerializeObject(al.Settings))
                                    .AddWithValue("@AdvertColl", al.AllowAdvertCollisions)
                                    .AddWithValue("@ContactColl", al.AllowContactCollisions)
                                    .AddWithValue("@TailMediaId", If(al.UseTailMediaItem, al.TailMediaId, 0))
                                End With
                                ' SCOPE_IDENTITY returns a decimal, so CInt converts it to the
                                ' integer Reference.
                                al.Reference = CInt(Await DatabaseFn.ExecuteScalarRetryAsync(cmd3, 5, 250))
                            End Using
                        Next

                    End If

                End Using

                ' Completing the scope lets the deletes, updates and inserts commit together when
                ' it is disposed.
                scope.Complete()
                ExitMethod2(DebugMode.Normal, "Success")
                Return True
            Catch ex As Exception
                ' Any exception from the connection or from any statement ends up here, and the
                ' method returns False.
                ReportError($"getting an asynchronous conection to the database to write the AdvertLines for media ID {theMediaItem.MediaId}", ex, silentMode)
                ExitMethod2(DebugMode.Normal, "Failed to write (with exception)")
                Return False
            End Try

        End Using

    End Function

#End Region

End Class

End Namespace
