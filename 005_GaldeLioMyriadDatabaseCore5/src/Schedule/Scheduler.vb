' Holds the per-station state the scheduler uses to pick categories and items: SQL fragments for
' category queries, adjacency counters for the songs and links around the current position, and
' caches of media, rules and play history. InitialiseAdjacentInformation builds each counter set
' from the station's attribute definitions. StorePreviousItem and IncrementSchedulingSeparations
' then update those counters as items are placed or slots go by, and ChooseCategory reads them to
' apply in-a-row, follow-by and separation limits. The two updating methods take
' _AdjacentInformationLock; ChooseCategory and ResetAdjacentItemCounts do not take it.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.DateHelper
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Items
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports System.Data.Common

Namespace Schedule

    Partial Public Class Scheduler
        Implements INotifyPropertyChanged
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Copies the handler into a local first, so a handler removed between the null check and
        ''' the call cannot leave a null delegate to invoke.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            Dim propChanged As PropertyChangedEventHandler = PropertyChangedEvent
            If propChanged IsNot Nothing Then
                propChanged(Me, New PropertyChangedEventArgs(propName))
            End If
        End Sub

        Private ReadOnly _Storage As Storage
        Private ReadOnly _MetricsWatcher As New Metrics.ObjectWatcher(Me)
        Private ReadOnly _StationId As Integer = 0
        ''' <summary>
        ''' Station whose attribute definitions are read; the constructor resolves it from the
        ''' database, or uses the station id itself when no storage is given.
        ''' </summary>
        Private ReadOnly _AttributesStationId As Integer = 0

        'This constructor exists purely to enable the design-time support of the GUI
        Private Sub New()
        End Sub

        Public Sub New(storage As Storage, stationId As Integer)
            _Storage = storage
            _StationId = stationId
            ' Without storage there is no database to ask, so attributes are taken from the
            ' scheduling station itself.
            If storage IsNot Nothing Then _AttributesStationId = storage.MyriadDatabase.GetStationAttributesId(stationId) Else _AttributesStationId = _StationId
        End Sub

#Region "Category SQL"

        Private Const GETCATEGORY_BY_MOSTRESTED_FIELDSQL As String =
            "SELECT  Media.MediaId,Media.ItemTitleId, ItemTitles.ItemTitle,Media.FirstReleaseYear, Media.AlbumId,Media.ContentType as MediaContentType, Media.Ending,Media.MediaStart, Media.MediaEnd,Media.IntroStart,Media.IntroEnd, Media.ExtroStart,Media.TimeStretchOption,  Media.[Length] as MediaLength, Media.LastModifiedDateUtc, Media.CreatedDateUtc," & vbCrLf &
            "          Media.StartDateUtc, Media.EndDateUtc, MIN(ABS(DATEDIFF(minute, @comparisonDate, ISNULL([Log].EstimatedStartDateUtc, '2000-01-01 00:00:00')))) AS SepMins," & vbCrLf &
            vbTab & vbTab & "  MediaAttributes.StationId, MediaAttributes.AttributeType, MediaAttributes.AttributeNumber," & vbCrLf &
            vbTab & vbTab & "  (SELECT MediaArtists.ArtistId AS i" & vbCrLf &
            vbTab & vbTab & "          FROM MediaArtists WHERE MediaId = Media.MediaId" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & "  ORDER BY ArtistIndex" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & "  FOR XML PATH('a'),ROOT ('artists')" & vbCrLf &
            "          ) AS AllArtists"

        Private Const GETCATEGORY_BY_MOSTRESTED_FROMSQL As String =
            " FROM    Media" & vbCrLf &
            vbTab & vbTab & vbTab & "LEFT OUTER JOIN ItemTitles ON Media.ItemTitleId = ItemTitles.ItemTitleId" & vbCrLf &
            vbTab & vbTab & vbTab & "LEFT OUTER JOIN [Log] ON Media.MediaId = [Log].MediaId" & vbCrLf &
            vbTab & vbTab & vbTab & "LEFT OUTER JOIN (SELECT * FROM MediaAttributes WHERE MediaAttributes.StationId=@StationID) as MediaAttributes ON Media.MediaId = MediaAttributes.MediaId" & vbCrLf &
            vbTab & vbTab & vbTab & "LEFT OUTER JOIN (SELECT * FROM MediaScheduling WHERE MediaScheduling.StationId=@StationID AND MediaScheduling.SchedulingItemType=@SchedulingHourRestrictions) as MediaScheduling ON Media.MediaId = MediaScheduling.MediaId" & vbCrLf &
            vbCrLf &
            "GROUP BY Media.MediaId,Media.ItemTitleId,Media.FirstReleaseYear, ItemTitles.ItemTitle,Media.AlbumId, Media.ContentType, Media.Ending,Media.MediaStart, Media.MediaEnd,Media.IntroStart,Media.IntroEnd, Media.ExtroStart,Media.TimeStretchOption, Media.[Length], Media.itemType, Media.LastModifiedDateUtc," & vbCrLf &
            "           Media.CreatedDateUtc, Media.StartDateUtc, Media.EndDateUtc, MediaAttributes.StationId, MediaAttributes.AttributeType,MediaAttributes.AttributeIndex, MediaAttributes.AttributeNumber" & vbCrLf &
            "          ,MediaScheduling.NumericValue" & vbCrLf &
            "          ,MediaScheduling.NumericIntValue1,MediaScheduling.NumericIntValue2,MediaScheduling.NumericIntValue3,MediaScheduling.NumericIntValue4,MediaScheduling.NumericIntValue5,MediaScheduling.NumericIntValue6,MediaScheduling.NumericIntValue7" & vbCrLf &
            vbCrLf &
            "HAVING  Media.ItemType=@itemType AND (MediaAttributes.StationId=@StationID" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND MediaAttributes.AttributeType=@attributeType" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND MediaAttributes.AttributeNumber=@attributeNumber)" & vbCrLf &
            vbCrLf &
            vbTab & vbTab & "  AND (Media.StartDateUtc IS NULL OR Media.StartDateUtc <= @startDateTime) AND (Media.EndDateUtc IS NULL OR Media.EndDateUtc >= @endDateTime)" & vbCrLf &
            "          AND (MediaScheduling.NumericValue=0 OR MediaScheduling.NumericValue IS NULL)" & vbCrLf

        ''' <summary>
        ''' Descending SepMins puts the media whose nearest play is furthest from the comparison
        ''' date first.
        ''' </summary>
        Private Const GETCATEGORY_BY_MOSTRESTED_ORDERBY_SQL As String = " ORDER BY SepMins DESC"

#End Region

#Region "Adjacent Information"

        Private ReadOnly _AdjacentInformationLock As New Object()
        Private ReadOnly _PreviousLinkInformation As New AdjacentItemsInfo
        Private ReadOnly _PreviousSongInformation As New AdjacentItemsInfo
        Private ReadOnly _NextSongInformation As New AdjacentItemsInfo
        ''' <summary>
        ''' Four counter sets, one each for the previous and next link and song; the previous sets
        ''' are read by ChooseCategory.
        ''' </summary>
        Private ReadOnly _NextLinkInformation As New AdjacentItemsInfo

        Private Const GETCATEGORY_HASITEMS_FIELDSQL As String = "SELECT TOP 1 Media.MediaId"

        ''' <summary>
        ''' Same filters as the most-rested query, but without the log join or grouping, so TOP 1
        ''' only tests whether any matching media exists.
        ''' </summary>
        Private Const GETCATEGORY_HASITEMS_FROMSQL As String =
            " FROM    Media" & vbCrLf &
            vbTab & vbTab & vbTab & "LEFT OUTER JOIN (SELECT * FROM MediaAttributes WHERE MediaAttributes.StationId=@StationID) as MediaAttributes ON Media.MediaId = MediaAttributes.MediaId" & vbCrLf &
            vbTab & vbTab & vbTab & "LEFT OUTER JOIN (SELECT * FROM MediaScheduling WHERE MediaScheduling.StationId=@StationID AND MediaScheduling.SchedulingItemType=@SchedulingHourRestrictions) as MediaScheduling ON Media.MediaId = MediaScheduling.MediaId" & vbCrLf &
            vbCrLf &
            "WHERE Media.ItemType=@itemType AND (MediaAttributes.StationId=@StationID" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND MediaAttributes.AttributeType=@attributeType" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND MediaAttributes.AttributeNumber=@attributeNumber)" & vbCrLf &
            vbCrLf &
            vbTab & vbTab & "  AND (Media.StartDateUtc IS NULL OR Media.StartDateUtc <= @startDateTime) AND (Media.EndDateUtc IS NULL OR Media.EndDateUtc >= @endDateTime)" & vbCrLf &
            "          AND (MediaScheduling.NumericValue=0 OR MediaScheduling.NumericValue IS NULL)" & vbCrLf

        ''' <summary>
        ''' Rebuilds the set from scratch: one in-a-row entry per available attribute type, one
        ''' separation counter per defined attribute number, and one in-a-row entry per tag. Does
        ''' nothing when there is no storage.
        ''' </summary>
        Private Sub InitialiseAdjacentInformation(info As AdjacentItemsInfo, itemType As MyriadItemTypes)
            If info IsNot Nothing AndAlso _Storage IsNot Nothing Then
                With info
                    .AttributeInARow.Clear()
                    .AttributeSeparation.Clear()
                    .TagsInARow.Clear()

                    For Each attType In Storage.GetAvailableAttributeTypes(IsSchedulePlusEnabled, False)
                        .AttributeInARow.Add(attType, New AdjacentItemAttributeInfo)

                        Dim attSeparation As New Dictionary(Of Integer, AdjacentItemAttributeInfo)
                        Dim allAttributes = _Storage.MyriadDatabase.GetStationAttributes(_AttributesStationId, CType(itemType, MediaItemTypes), attType)
                        If allAttributes IsNot Nothing Then
                            For Each attribute In allAttributes
                                ' A count of -1 marks an attribute not yet seen since
                                ' initialisation; ChooseCategory treats -1 as meeting any
                                ' separation. Dictionary.Add throws if the station returns the
                                ' same attribute number twice.
                                attSeparation.Add(attribute.AttributeNumber, New AdjacentItemAttributeInfo() With {.AttributeNumber = attribute.AttributeNumber, .Count = -1, .TempInfo = attribute})
                            Next
                        End If
                        .AttributeSeparation.Add(attType, attSeparation)
                    Next

                    Dim allTags = _Storage.MyriadDatabase.GetStationAttributes(_AttributesStationId, CType(itemType, MediaItemTypes), AttributeTypeInfo.AttributesTypeEnum.Tags)
                    For Each tag In allTags
                        .TagsInARow.Add(tag.AttributeNumber, New AdjacentItemAttributeInfo() With {.AttributeNumber = tag.AttributeNumber, .TempInfo = tag})
                    Next
                End With
            End If
        End Sub

        ''' <summary>
        ''' Only links and songs are tracked; any other item type leaves all counters untouched.
        ''' </summary>
        Friend Sub StorePreviousItem(item As LogItem)
            If item Is Nothing Then Return

            Select Case item.ItemType
                Case MyriadItemTypes.Link
                    StoreAdjacentItemInternal(item, _PreviousLinkInformation)
                Case MyriadItemTypes.Song
                    StoreAdjacentItemInternal(item, _PreviousSongInformation)
            End Select
        End Sub

        Private Sub StoreAdjacentItemInternal(item As LogItem, info As AdjacentItemsInfo)
            If item Is Nothing Then Return

            SyncLock _AdjacentInformationLock
                With item

                    For Each attType In Storage.GetAvailableAttributeTypes(IsSchedulePlusEnabled, False)
                        ' The item's attribute number for each type is read at index 1 + attType
                        ' of its Information array.
                        Dim nAttributeNumber As Integer = .Information(1 + attType)
                        ' A zero means the item carries no value for this type, so the first
                        ' attribute scheduled for it is used in its place.
                        If nAttributeNumber = 0 Then nAttributeNumber = .SchedulerSettings.GetFirstScheduledAttribute(attType)
                        info.SetAttributeNumber(attType, nAttributeNumber)
                        If info.AttributeSeparation.ContainsKey(attType) Then
                            Dim sepList = info.AttributeSeparation(attType)
                            ' The played attribute's counter resets to 0, and every other seen
                            ' counter grows by one; -1 stays -1. Example: {3:-1, 5:2, 7:0} after
                            ' an item with attribute 7 becomes {3:-1, 5:3, 7:1→0}, giving {3:-1,
                            ' 5:3, 7:0}. The loop changes only the value objects, each in its own
                            ' iteration, never the dictionary itself.
                            Parallel.ForEach(sepList, Sub(sepItem)
                                                          If sepItem.Key = nAttributeNumber Then
                                                              sepItem.Value.Count = 0
                                                          ElseIf sepItem.Value.Count >= 0 Then
                                                              sepItem.Value.Count += 1
                                                          End If
                                                      End Sub)
                        End If
                    Next
                    ' Tags come from the item's media for this station; with no media item,
                    ' Nothing is passed on.
                    info.SetTagsInARow(.MediaItem?.GetAttributes(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Tags))
                End With
            End SyncLock
        End Sub

        ''' <summary>
        ''' Records a slot that passed without an item of this type: the current attribute number
        ''' drops to 0 and every seen separation counter advances, so gaps count toward separation.
        ''' </summary>
        Friend Sub IncrementSchedulingSeparations(itemType As MyriadItemTypes)
            SyncLock _AdjacentInformationLock
                Dim info As AdjacentItemsInfo
                Select Case itemType
                    Case MyriadItemTypes.Song
                        info = _PreviousSongInformation
                    Case MyriadItemTypes.Link
                        info = _PreviousLinkInformation
                    Case Else
                        ' Types other than songs and links have no counter set, so the method
                        ' leaves; exiting the SyncLock block releases the lock.
                        Return
                End Select

                For Each attType In Storage.GetAvailableAttributeTypes(IsSchedulePlusEnabled, False)
                    info.SetAttributeNumber(attType, 0)
                    If info.AttributeSeparation.ContainsKey(attType) Then
                        Dim sepList = info.AttributeSeparation(attType)
                        Parallel.ForEach(sepList, Sub(item) If item.Value.Count >= 0 Then item.Value.Count += 1)
                    End If
                Next

            End SyncLock
        End Sub

        ''' <summary>
        ''' Clears all four counter sets, for example before scheduling restarts from a new point.
        ''' </summary>
        Friend Sub ResetAdjacentItemCounts()
            _PreviousSongInformation.ClearInformation()
            _PreviousLinkInformation.ClearInformation()
            _NextSongInformation.ClearInformation()
            _NextLinkInformation.ClearInformation()
        End Sub

        ''' <summary>
        ''' Returns a category number chosen at random from the slot's candidates, after applying
        ''' the rules for the previous category, or 0 when no slots are given or every candidate is
        ''' ruled out.
        ''' </summary>
        Private Function ChooseCategory(itemType As MyriadItemTypes, slots As List(Of Short), rules As StationRules, generator As Random) As Integer
            If slots Is Nothing OrElse slots.Count = 0 Then Return 0

            ' Works on a copy, so removing candidates never changes the caller's slot list.
            Dim allCategories = slots.ToList
            Dim previousInfo = If(itemType = MyriadItemTypes.Song, _PreviousSongInformation, _PreviousLinkInformation)
            ' Links use the link criteria and every other type uses the song criteria, while the
            ' counters come from the previous-link set for every type except songs.
            Dim criteria = If(itemType <> MyriadItemTypes.Song, rules?.Settings?.LinkCategoryCriteria, rules?.Settings?.SongCategoryCriteria)

            Dim curCategory = previousInfo.AttributeInARow(AttributeTypeInfo.AttributesTypeEnum.Category)
            Dim categoryRestrictions As PerAttributeCriteria = Nothing
            If rules IsNot Nothing AndAlso criteria IsNot Nothing AndAlso curCategory.AttributeNumber > 0 AndAlso criteria.TryGetValue(curCategory.AttributeNumber, categoryRestrictions) Then
                ' Example: with MinInRow 2 and one item of the current category placed so far, the
                ' current category is returned at once. With MaxInRow 3 and a count of 3, it is
                ' removed from the candidates instead.
                If categoryRestrictions.MinInRow > 0 AndAlso curCategory.Count < categoryRestrictions.MinInRow Then
                    ' We need to continue with our current category.
                    Return curCategory.AttributeNumber
                ElseIf categoryRestrictions.MaxInRow > 0 AndAlso curCategory.Count >= categoryRestrictions.MaxInRow Then
                    ' We have reached the max in row for this category, so we can no longer choose it.
                    allCategories.RemoveAll(Function(cat) cat = curCategory.AttributeNumber)
                End If

                ' Applies to songs only; each category listed for the current one is dropped from
                ' the candidates.
                If itemType = MyriadItemTypes.Song AndAlso categoryRestrictions.PreventFollowBy IsNot Nothing Then
                    ' This category is not allowed to follow the last categories.
                    For Each previousCategory In categoryRestrictions.PreventFollowBy
                        allCategories.RemoveAll(Function(cat) cat = previousCategory) ' Remove the previous categories from being followed by this current one...
                    Next
                End If
            End If

            While allCategories.Count > 0
                ' Uniform pick over the remaining list; a category listed in several slots is more
                ' likely to be picked, and RemoveAll later drops every copy.
                Dim chosen = allCategories(generator.Next(0, allCategories.Count))

                ' Staying on the current category under its MaxInRow skips the separation check.
                ' With MaxInRow 0, Count < 0 is false, so that case goes on to the checks below.
                If chosen = curCategory.AttributeNumber AndAlso categoryRestrictions IsNot Nothing AndAlso curCategory.Count < categoryRestrictions.MaxInRow Then
                    'So the item we chose is still of the current category, so we can routinely select it
                    Return chosen
                ElseIf IsSchedulePlusEnabled AndAlso criteria IsNot Nothing Then
                    Dim crit As PerAttributeCriteria = Nothing
                    ' A category with no criteria, or a negative separation, has no spacing rule
                    ' and is accepted.
                    If Not criteria.TryGetValue(chosen, crit) OrElse crit.Separation < 0 Then Return chosen

                    Dim sepInfo As AdjacentItemAttributeInfo = Nothing
                    If Not previousInfo.AttributeSeparation(AttributeTypeInfo.AttributesTypeEnum.Category).TryGetValue(chosen, sepInfo) Then Return chosen
                    ' Example: Separation 4 with a counter of 2 fails, so that category is removed
                    ' and the loop picks again; a counter of -1 or 4 passes.
                    If sepInfo.Count = -1 Or sepInfo.Count >= crit.Separation Then Return chosen
                    allCategories.RemoveAll(Function(cat) cat = chosen)
                Else
                    Return chosen
                End If
            End While

            ' Reached only when every candidate was removed by the separation checks or by the
            ' rules above.
            Return 0
        End Function

#End Region

#Region "Cached info"
        ''' <summary>
        ''' Media items keyed by id, kept so repeated lookups during scheduling can reuse a loaded
        ''' item.
        ''' </summary>
        Private ReadOnly _MediaItemCache As New Dictionary(Of Integer, MediaItem)

        Private _DefaultStationRules As StationRules
        Private ReadOnly _StationRulesCache As New Dictionary(Of Integer, StationRules)
        ''' <summary>
        ''' Rules are cached separately for general lookups and per-clock lookups, each keyed by an
        ''' integer id, with the default station rules held on their own.
        ''' </summary>
        Private ReadOnly _PerClockStationRulesCache As New Dictionary(Of Integer, StationRules)

        ''' <summary>
        ''' Chooses which attribute types take part in the counters and turns on the separation
        ''' checks in ChooseCategory.
        ''' </summary>
        Friend IsSchedulePlusEnabled As Boolean

        ''' <summary>
        ''' Play-history caches keyed by an integer id, one each for media items, titles, artists
        ''' and albums, plus separate title and artist caches for history on adjacent days.
        ''' </summary>
        Private ReadOnly _MediaItemHistoryCache As New Dictionary(Of Integer, ItemHistoryStruct)
        Private ReadOnly _ItemTitleHistoryCache As New Dictionary(Of Integer, ItemHistoryStruct)
        Private ReadOnly _ArtistHistoryCache As New Dictionary(Of Integer, ItemHistoryStruct)
        Private ReadOnly _ItemTitleAdjacentDayHistoryCache As New Dictionary(Of Integer, ItemHistoryStruct)
        Private ReadOnly _ArtistAdjacentDayHistoryCache As New Dictionary(Of Integer, ItemHistoryStruct)
        Private ReadOnly _AlbumHistoryCache As New Dictionary(Of Integer, ItemHistoryStruct)
#End Region
    End Class
End Namespace
