' Loads one scheduling deck (the media of a single station, item type and category, in deck order)
' into a list of CategoryItem objects. ReadDeckItemsAsync runs one query that joins MediaDeck to
' Media. Subqueries pack each item's artist ids, per-station attributes (as XML) and a seven-value
' weekly hour-restriction row into extra columns. Each row is filled through
' Storage.FillMediaDeckItemFromReader and then FillCategoryItemFromRecordset, and its hour
' restrictions are applied last. A missing database or any failure returns Nothing instead of
' throwing.
#Region "Imports"
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.SharedClasses
Imports GaldeLio.Common5.Splits
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.Myriad5.Directory
Imports GaldeLio.MyriadDatabaseCore5.Alf
Imports GaldeLio.MyriadDatabaseCore5.Audio
Imports GaldeLio.MyriadDatabaseCore5.Live
Imports GaldeLio.MyriadDatabaseCore5.Logging
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadDatabaseCore5.Media.MediaItemBase
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Storage
Imports GaldeLio.MyriadDatabaseCore5.WebSchedule
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Threading.Tasks
Imports System.Linq
Imports GaldeLio.MyriadCore5.Station
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient
Imports System.IO
Imports CsvHelper
Imports System.Collections.Concurrent
Imports GaldeLio.Multimedia5.NAudio
Imports GaldeLio.Common5.Serialization
Imports GaldeLio.MyriadDatabaseCore5.Media.MediaReference
Imports System.Data.Common
Imports GaldeLio.MyriadDatabaseCore5.LeftPanel
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadCore5.Scheduling
#End Region

Namespace Schedule
Partial Public Class Scheduler
    Implements INotifyPropertyChanged

#Region "Scheduling Decks"
    ''' <summary>
    ''' Reads through a specific Deck an buildes a list of <see cref="CategoryItem"></see>
    ''' objects that represent the deck
    ''' </summary>
    ''' <param name="itemType">Item Type of the deck</param>
    ''' <param name="categoryNumber">Category Numer of the deck</param>
    ''' <param name="stationId">Station ID of the deck</param>
    ''' <param name="destinationDateTimeUtc">The Es->Us->Them UTC Date/Time of the item</param>
    Friend Async Function ReadDeckItemsAsync(itemType As MediaItemTypes, categoryNumber As Integer, stationId As Integer, Optional destinationDateTimeUtc As Date? = Nothing, Optional generator As Random = Nothing, Optional silentMode As Boolean = False) As Task(Of List(Of CategoryItem))
        Const DebugThisMethod As DebugMode = DebugMode.Normal

        ' Paired with the ExitMethod2 calls on every return path, so the trace shows how the
        ' method ended.
        EnterMethod2(DebugThisMethod, "", "ReadDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\Scheduler.vb", 5931)
        ' Without a database object no deck can be read. Callers get Nothing rather than an empty
        ' list, so they must treat the two differently.
        If _Storage.MyriadDatabase Is Nothing Then
            ExitMethod2(DebugThisMethod, "No DB Object", "ReadDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\Scheduler.vb", 5934)
            Return Nothing
        End If

        ' Attributes and scheduling rows are keyed by this attributes id, while the deck rows are
        ' keyed by the station id passed in. It is resolved once, before the query, and bound to
        ' @attributesStationId.
        Dim attributesStationId = _Storage.MyriadDatabase.GetStationAttributesId(stationId)
        Try
            Using dbConnection = Await _Storage.MyriadDatabase.GetNewDbConnectionAsync(False)
                ' Rows come back ordered by Position, so the list keeps deck order. AllArtists
                ' joins ArtistIds in ArtistIndex order as ",12,40", and SUBSTRING from character 2
                ' strips the leading comma to give "12,40". HourRestrictions joins the seven
                ' NumericIntValue columns of one MediaScheduling row with commas.
                Dim commandString As String = "SELECT      MediaDeck.MediaId, MediaDeck.CategoryIndex, MediaDeck.CategoryNumber, MediaDeck.Position,
            MediaDeck.CurTimesTested, MediaDeck.AvgTimesTestedBeforeSchedule, MediaDeck.NumTimesInAverage,
			Media.ItemTitleId,Media.FirstReleaseYear,SUBSTRING((SELECT ','+ CONVERT(nvarchar, MediaArtists.ArtistId) as [text()]
                                                    FROM MediaArtists
                                                    WHERE MediaId = MediaDeck.MediaId
                                                    ORDER BY ArtistIndex
                                                    FOR XML PATH('')
                                                  ),2,10000) AS AllArtists,

										  (SELECT MediaAttributes.StationId as s, MediaAttributes.AttributeType as t, MediaAttributes.AttributeIndex as i,
												  MediaAttributes.AttributeNumber as n
													FROM MediaAttributes
													WHERE MediaAttributes.MediaId=MediaDeck.MediaId AND MediaAttributes.StationId=@attributesStationId
													ORDER BY MediaAttributes.AttributeType,MediaAttributes.AttributeIndex
													FOR XML PATH('a'),ROOT ('attrs')) as PerStationAttrs,

                                          (SELECT TOP 1 CAST(MediaScheduling.NumericIntValue1 as varchar) +',' +
             											CAST(MediaScheduling.NumericIntValue2 as varchar) +',' +
             											CAST(MediaScheduling.NumericIntValue3 as varchar) +',' +
             											CAST(MediaScheduling.NumericIntValue4 as varchar) +',' +
             											CAST(MediaScheduling.NumericIntValue5 as varchar) +',' +
             											CAST(MediaScheduling.NumericIntValue6 as varchar) +',' +
             											CAST(MediaScheduling.NumericIntValue7 as varchar)
             											  FROM MediaScheduling
             											  WHERE MediaScheduling.MediaId=MediaDeck.MediaId AND MediaScheduling.StationId=@attributesStationId
                                                                AND MediaScheduling.SchedulingItemType=@SchedulingItemType) as HourRestrictions,

			Media.ContentType as MediaContentType, Media.AlbumId, Media.MediaStart,Media.MediaEnd, Media.[Length] as MediaLength,Media.IntroStart,Media.IntroEnd,Media.ExtroStart,Media.Ending,
            Media.StartDateUtc,Media.EndDateUtc,Media.TimeStretchOption

FROM        MediaDeck INNER JOIN Media ON MediaDeck.MediaId = Media.MediaId

WHERE       (MediaDeck.StationId = @StationId) AND (MediaDeck.ItemType = @itemType) AND (MediaDeck.CategoryNumber = @categoryNumber)

order by MediaDeck.Position"
                Dim decks As New List(Of CategoryItem)
                Using command As New SqlClient.SqlCommand(commandString, dbConnection)

                    command.Parameters.AddWithValue("@stationid", stationId)
                    command.Parameters.AddWithValue("@attributesStationId", attributesStationId)
                    command.Parameters.AddWithValue("@itemType", CInt(itemType))
                    command.Parameters.AddWithValue("@categoryNumber", categoryNumber)
                    ' Restricts the HourRestrictions subquery to the MaxHoursWeek scheduling row
                    ' type.
                    command.Parameters.AddWithValue("@SchedulingItemType", MediaItemScheduling.SchedulingItemTypeEnum.MaxHoursWeek)

                    ' Goes through the DatabaseFn retrying helper, with 5 and 250 as its
                    ' arguments, rather than calling ExecuteReader directly.
                    Using reader = Await DatabaseFn.ExecuteReaderRetryAsync(command, 5, 250)
                        Do While Await reader.ReadAsync
                            Dim deck As New CategoryItem
                            With deck
                                ' The query returns no StationId or ItemType columns, so both are
                                ' copied from the arguments before the reader fills the rest.
                                .MediaDeckItem = New Media.MediaDeckItem
                                With .MediaDeckItem
                                    .StationId = stationId
                                    .ItemType = itemType
                                End With
                                Storage.FillMediaDeckItemFromReader(reader, .MediaDeckItem)
                                ' MediaInfo is created with only the MediaId before
                                ' FillCategoryItemFromRecordset runs.
                                .MediaInfo = New MediaItemInfo With {.MediaId = deck.MediaDeckItem.MediaId}
                                ' Passes the destination time, random generator and silent flag
                                ' through unchanged, so the row's remaining fields are filled with
                                ' the same context as the call.
                                FillCategoryItemFromRecordset(deck, reader, attributesStationId, destinationDateTimeUtc, generator, silentMode)
                                ' Comes back as Nothing when the item has no MaxHoursWeek row for
                                ' the attributes station, and the item is then left without hour
                                ' restrictions.
                                Dim hourRestrictString = DatabaseFn.SafeItem(reader, "HourRestrictions", CStr(Nothing))
                                If Not String.IsNullOrWhiteSpace(hourRestrictString) Then
                                    Dim hourRestriction = hourRestrictString.Split(","c)
                                    Dim hourRestrictions = hourRestriction.Count
                                    ' The 1-based position of each value is passed as the first
                                    ' argument of AddDayHourRestriction. For "0,3,0,0,0,0,2",
                                    ' positions 2 and 7 get limits of 3 and 2 hours. Zero values
                                    ' are skipped, and so is any non-numeric text, because Val
                                    ' turns it into 0.
                                    For item = 1 To hourRestrictions
                                        Dim numHours = CInt(Val(hourRestriction(item - 1)))
                                        If numHours > 0 Then
                                            .MediaInfo.AddDayHourRestriction(item, numHours)
                                        End If
                                    Next
                                End If
                            End With
                            ' Items are appended in reader order, which keeps the Position
                            ' ordering from the query.
                            decks.Add(deck)
                        Loop
                    End Using
                End Using
                ExitMethod2(DebugThisMethod, "Returning " & decks.Count, "ReadDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\Scheduler.vb", 6045)
                ' An empty list here means the deck has no rows, which is different from the
                ' Nothing returned on failure.
                Return decks
            End Using
        Catch ex As Exception
            ' Any exception, whether from the connection, the query or filling an item, is
            ' reported with the caller's silent flag. Items already read are discarded and Nothing
            ' is returned.
            ReportError("opening a connection to the database to read the Scheduling Decks", ex, silentMode)
            ExitMethod2(DebugThisMethod, "", "ReadDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\Scheduler.vb", 6052)
            Return Nothing
        End Try
    End Function

#End Region

End Class
End Namespace
