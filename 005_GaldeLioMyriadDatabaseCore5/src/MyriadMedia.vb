' Populates an existing MediaItem from the current row of a SQL reader and reports how the fill
' went. Core columns are copied first. XML and JSON columns then add artists, loops, per-item
' infos and now-playing entries. Media-list items recurse through PrvReadItems, carrying a stack
' of ids that blocks cycles. The AdditionalInfo flags decide which optional blocks run;
' attributes, notes and custom fields each need a further query on a separate connection. Most
' sub-parts swallow their own errors, so a partly filled item can still return Ok, while an error
' that escapes to the outer Catch returns Failed and leaves earlier assignments in place.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net.Http
Imports HtmlAgilityPack
Imports CsvHelper
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports DevComponents.WPF.Controls
Imports Newtonsoft
Imports GaldeLio.Common5

Partial Public Class MyriadMedia
    Implements IMedia
    Implements INotifyPropertyChanged

#Region "Private Methods"


#Region "General"

    'fills values from a database row for an existing (blank) object
    Private Function FillMediaItemFromReader(mediaItem As MediaItem, mediaItemReader As SqlDataReader, attributesStationId As Integer, additionalInfo As MediaItem.AdditionalInfoEnum, additionalFields As List(Of String), alreadyReadIdsStack As List(Of Integer), checkContentExists As Boolean, silentMode As Boolean) As FillMediaItemResultEnum

        ' A null reader fails at once, before any property of mediaItem is touched.
        If mediaItemReader Is Nothing Then Return FillMediaItemResultEnum.Failed
        Try
            ' The result starts as Ok and is only lowered to RelatedItemsRejected in the
            ' media-list branch. Any exception that reaches the outer Catch returns Failed
            ' instead.
            Dim returnValue As FillMediaItemResultEnum = FillMediaItemResultEnum.Ok

            With mediaItem

                ' Marked as saved before any column is read, so even a fill that later fails
                ' leaves the item flagged as coming from the database.
                .SavedInDatabase = True

                .ExternalReference = SafeItem(mediaItemReader, "ExternalReference", Nothing)
                .ItemTitle = SafeItem(mediaItemReader, "ItemTitle", Nothing)
                .ItemTitleId = SafeItem(Of Integer)(mediaItemReader, "ItemTitleId", 0)
                .ItemDescription = SafeItem(mediaItemReader, "ItemDescription", "")
                ' Empty strings are turned into Nothing for the description and both display
                ' fields, so later code only needs to test for Nothing.
                If .ItemDescription = "" Then .ItemDescription = Nothing
                .DisplayAs = SafeItem(mediaItemReader, "DisplayAs", Nothing)
                If .DisplayAs = "" Then .DisplayAs = Nothing
                .DisplayBy = SafeItem(mediaItemReader, "DisplayBy", Nothing)
                If .DisplayBy = "" Then .DisplayBy = Nothing


                ' AllArtists holds an XML fragment of "a" elements, each with i, n and v children.
                ' It is parsed outside the per-artist Try, so malformed XML goes to the outer
                ' Catch and the whole fill returns Failed.
                Dim allArtists As String = SafeItem(mediaItemReader, "AllArtists", "")
                If allArtists > "" Then
                    Dim allArtistsXml As XElement = XElement.Parse(allArtists)
                    For Each Artist As XElement In allArtistsXml.Descendants("a")
                        ' Each artist has its own Try, so an entry with a non-numeric id is
                        ' skipped and the remaining artists are still added.
                        Try
                            'n = Name, v = retainer, i = id
                            Dim artistId As Integer = CInt(Artist.Elements("i").Value)
                            Dim artistName As String = Artist.Elements("n").Value
                            Dim retainer As Integer? = Nothing
                            ' VB's Value on an element sequence gives the first element's text, or
                            ' Nothing when there is none. An artist without a v child therefore
                            ' keeps a Nothing retainer.
                            If Artist.Elements("v").Value IsNot Nothing Then retainer = CInt(Artist.Elements("v").Value)
                            .AddArtist(artistId, artistName, retainer)


                        Catch ex As Exception

                        End Try
                    Next

                End If

                'item type and content type and location etc
                Dim contentType As MediaItem.ContentTypesEnum = MediaItem.ContentTypesEnum.AudioFile

                ' When the row gives no ContentType, AudioFile is supplied as the default. The
                ' Select below depends on this value being set first.
                .ContentType = SafeItem(Of MediaItem.ContentTypesEnum)(mediaItemReader, "ContentType", contentType)
                Dim mediaLocation As String = SafeItem(mediaItemReader, "Location", Nothing)

                'unified handling for imported standard media files (audio, image video)
                Select Case .ContentType
                    ' For audio and image items, the Location column is only a name relative to a
                    ' base folder found from MediaId. For example, base path P and Location
                    ' "a.wav" give "P\a.wav". MediaId is never read from the row here, so the
                    ' caller must set it before this call.
                    Case MediaItem.ContentTypesEnum.AudioFile, MediaItem.ContentTypesEnum.Image 'location is main location
                        .MediaLocation = GetMediaItemBasePath(.MediaId, DataLocations.LocationTypeEnum.Main) & "\" & mediaLocation & ""
                        ' With the local cache enabled, LocalMediaLocation is built the same way
                        ' and LocalContentExists is left for CheckContentExists to decide.
                        ' Otherwise it is forced to No.
                        If _MyriadDatabase.FileLocations.IsLocalCacheEnabled Then
                            .LocalMediaLocation = GetMediaItemBasePath(.MediaId, DataLocations.LocationTypeEnum.LocalCache) & "\" & mediaLocation & ""
                        Else
                            .LocalContentExists = MediaItem.ContentExistsEnum.No
                        End If

                    ' Every other content type stores its location as a full path, with empty
                    ' turned into Nothing, and never has a local copy.
                    Case Else
                        'unified handling for all other media types = location is actual path
                        If mediaLocation = "" Then mediaLocation = Nothing
                        .MediaLocation = mediaLocation
                        .LocalContentExists = MediaItem.ContentExistsEnum.No

                End Select

                ' This must follow the location assignments above, because the check inspects the
                ' paths that were just built.
                If checkContentExists Then .CheckContentExists() 'actual check

                .ItemType = SafeItem(Of MediaItemTypes)(mediaItemReader, "ItemType", MediaItemTypes.Unknown)
                .IsSweeper = SafeItem(Of Boolean)(mediaItemReader, "IsSweeper", False)

                ' A Date default of Nothing is Date.MinValue, so "> Nothing" only passes when the
                ' row held a real value. Stored times are UTC and converted to local.
                Dim createdDateUtc As Date = SafeItem(Of Date)(mediaItemReader, "CreatedDateUtc", Nothing)
                If createdDateUtc > Nothing Then
                    .CreatedDateTime = createdDateUtc.ToLocalTime

                End If
                Dim lastModifiedDateUtc As Date = SafeItem(Of Date)(mediaItemReader, "LastModifiedDateUtc", Nothing) 'important - item updates (ie file importing) will not be picked up by devices if this is nothing (mddatetime = nothin)
                If lastModifiedDateUtc > Nothing Then
                    .LastModifiedDateTime = lastModifiedDateUtc.ToLocalTime
                End If
                .ItemStatus = SafeItem(Of MediaItem.ItemStatusFlags)(mediaItemReader, "ItemStatus", MediaItem.ItemStatusFlags.Normal)
                .ItemStatusReference = SafeItem(mediaItemReader, "ItemStatusReference", Nothing)

                'handle medialength and any other media length stuff here
                .TotalLength = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "Length", 0))

                .MediaLength.Start = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "MediaStart", 0))
                ' The media end defaults to the total length. For example, Length 180 with no
                ' MediaEnd gives a range ending at 180 s.
                .MediaLength.End = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "MediaEnd", .TotalLength.TotalSeconds))

                ' Both intro bounds default to the media start, so an item with no intro data gets
                ' a zero-width intro. For example, MediaStart 2.5 gives an intro from 2.5 to 2.5.
                .Intro.Start = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "IntroStart", .MediaLength.Start.TotalSeconds))
                .Intro.Middle = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "IntroMiddle", 0))
                .Intro.End = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "IntroEnd", .MediaLength.Start.TotalSeconds))

                ' Hook bounds default to zero rather than to the media start, unlike the intro.
                .Hook.Start = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "HookStart", 0))
                .Hook.End = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "HookEnd", 0))

                ' Loops is a JSON array of MediaLoopTiming. Entries are appended to the existing
                ' collection, and a parse failure leaves that collection unchanged.
                Dim loops As String = SafeItem(mediaItemReader, "Loops", "")
                If loops > "" Then
                    Try
                        Dim mediaItemLoops As ObservableCollection(Of MediaLoopTiming) = Json.JsonConvert.DeserializeObject(Of ObservableCollection(Of MediaLoopTiming))(loops)
                        If mediaItemLoops.Count > 0 Then
                            For Each [loop] In mediaItemLoops
                                .Loops.Add([loop])
                            Next
                        End If
                    Catch ex As Exception

                    End Try
                End If

                ' The extro always ends at the media end, and its start defaults to that same
                ' point. For example, a media end of 180 with no ExtroStart gives an extro from
                ' 180 to 180.
                Dim extro As New MediaTiming(TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "ExtroStart", .MediaLength.End.TotalSeconds)), .MediaLength.End) 'as per original script import
                .Extro = extro

                .TimeStretchOption = SafeItem(Of Integer)(mediaItemReader, "TimeStretchOption", 0)

                'media item (file) reference points - hopefully, in future, all mediaitemtiming referencing will be done using this
                .MediaLength.StartMediaId = SafeItem(Of Integer)(mediaItemReader, "MediaStartMediaId", 0)
                ' Each timing point also carries a media-id reference, with 0 supplied as the
                ' default. The Extro reference must be set after the Extro object is replaced
                ' above, or it would be lost.
                .Intro.StartMediaId = SafeItem(Of Integer)(mediaItemReader, "IntroStartMediaId", 0)
                .Intro.MiddleMediaId = SafeItem(Of Integer)(mediaItemReader, "IntroMiddleMediaId", 0)
                .Intro.EndMediaId = SafeItem(Of Integer)(mediaItemReader, "IntroEndMediaId", 0)
                .Hook.StartMediaId = SafeItem(Of Integer)(mediaItemReader, "HookStartMediaId", 0)
                .Hook.EndMediaId = SafeItem(Of Integer)(mediaItemReader, "HookEndMediaId", 0)
                .Extro.StartMediaId = SafeItem(Of Integer)(mediaItemReader, "ExtroStartMediaId", 0)
                .MediaLength.EndMediaId = SafeItem(Of Integer)(mediaItemReader, "MediaEndMediaId", 0)


                .OutCue = SafeItem(mediaItemReader, "OutCue", Nothing)
                .Ending = SafeItem(Of MediaItem.MediaEndingEnum)(mediaItemReader, "Ending", MediaItem.MediaEndingEnum.NonSpecific)

                ' The item's current colours are passed as the defaults, so a missing column keeps
                ' whatever colour the object already had.
                .BackColor = SafeItem(Of System.Windows.Media.Color)(mediaItemReader, "BackColor", .BackColor)
                .TextColor = SafeItem(Of System.Windows.Media.Color)(mediaItemReader, "TextColor", .TextColor)

                .BoundItemMediaId = SafeItem(Of Integer)(mediaItemReader, "BoundItemMediaId", 0)
                ' Passing Nothing as the enum default gives the enum's zero value.
                .BoundItemPosition = SafeItem(Of MediaItem.BoundItemPositionEnum)(mediaItemReader, "BoundItemPosition", Nothing)

                'optional values
                Dim startDateUtc As Date = SafeItem(Of Date)(mediaItemReader, "StartDateUtc", Nothing)
                ' Optional start and end dates are only set when present, using the same MinValue
                ' test as the other dates.
                If startDateUtc <> Nothing Then
                    .StartDateTime = startDateUtc.ToLocalTime
                End If
                Dim endDateUtc As Date = SafeItem(Of Date)(mediaItemReader, "EndDateUtc", Nothing)
                If endDateUtc <> Nothing Then
                    .EndDateTime = endDateUtc.ToLocalTime
                End If

                'per item or per station values
                Dim allInfos As String = SafeItem(mediaItemReader, "AllInfos", "")
                ' AllInfos is an XML fragment of "i" elements. It is parsed before the inner Try,
                ' so bad XML reaches the outer Catch and the fill returns Failed.
                If allInfos > "" Then
                    Dim allInfosXml As XElement = XElement.Parse(allInfos)
                    Try
                        ' Entries for which SetXml returns False are left out of the list.
                        Dim infos As List(Of MediaItemInfo) = allInfosXml.Descendants("i").ToList.Select(Function(x)
                                                                                                           Dim info As New MediaItemInfo
                                                                                                           If info.SetXml(x) Then
                                                                                                               Return info
                                                                                                           Else
                                                                                                               Return Nothing
                                                                                                           End If
                                                                                                       End Function).Where(Function(i) i IsNot Nothing).ToList

                        Select Case .ContentType
                            Case MediaItem.ContentTypesEnum.Command
                                ' The command text comes only from the CommandText info at index
                                ' 0. Entries at other indexes are ignored.
                                Dim command As MediaItemInfo = infos.Where(Function(i) i.InfoType = MediaItemInfo.InfoTypeEnum.CommandText And i.InfoIndex = 0).FirstOrDefault
                                If command IsNot Nothing Then
                                    .CommandText = command.StringValue
                                End If


                            Case MediaItem.ContentTypesEnum.MediaListAll, MediaItem.ContentTypesEnum.MediaListRandom, MediaItem.ContentTypesEnum.MediaListRotate


                                ' Member values are media ids, ordered by InfoIndex, which sets
                                ' the order of the related items.
                                Dim relatedItemsList As List(Of Integer) = (From i In infos Where i.InfoType = MediaItemInfo.InfoTypeEnum.MediaListMember Order By i.InfoIndex Select i.Value).ToList

                                ' Each level builds a fresh copy of its ancestors' ids plus its
                                ' own. Sibling lists therefore never see each other's ids, and
                                ' only true ancestors are blocked.
                                Dim readIdsStack As New List(Of Integer)
                                If alreadyReadIdsStack IsNot Nothing Then readIdsStack.AddRange(alreadyReadIdsStack)
                                readIdsStack.Add(.MediaId)

                                'remove any recursive or forward-referred related items
                                If relatedItemsList.RemoveAll(Function(r) readIdsStack.Contains(r)) <> 0 Then
                                    returnValue = FillMediaItemResultEnum.RelatedItemsRejected
                                End If

                                ' The extended stack is passed down, so each deeper level refuses
                                ' every id above it and the recursion cannot loop.
                                .RelatedMediaItems = PrvReadItems(relatedItemsList, attributesStationId, True, additionalInfo, readIdsStack, silentMode)

                                If .RelatedMediaItems IsNot Nothing AndAlso .RelatedMediaItems.Count > 0 Then

                                    Select Case .ContentType
                                        ' List-all and random items keep the default selected
                                        ' index and take their timing from the related items.
                                        Case MediaItem.ContentTypesEnum.MediaListAll, MediaItem.ContentTypesEnum.MediaListRandom 'all related items included (default 0 selected index)
                                            .UpdateTimingFromRelated()
                                        Case MediaItem.ContentTypesEnum.MediaListRotate 'selected index
                                            ' The selected member is the first one whose InfoState
                                            ' is 1. The value stored is its InfoIndex, and
                                            ' FirstOrDefault gives 0 when no member is marked.
                                            Dim selectedIndex As Integer = (From i In infos Where i.InfoType = MediaItemInfo.InfoTypeEnum.MediaListMember And i.InfoState = 1 Select i.InfoIndex).FirstOrDefault
                                            .SelectedRelatedMediaItemIndex = selectedIndex
                                            .UpdateTimingFromRelated()
                                    End Select

                                End If

                        End Select


                        'New = playlist definition in MP5; Rest = per station definition (MP3)
                        Dim playlistCategories As List(Of MediaItemInfo) = (From i In infos Where i.InfoType = MediaItemInfo.InfoTypeEnum.NowPlayingUpdate Select i).ToList

                        If playlistCategories IsNot Nothing AndAlso playlistCategories.Any Then
                            Try
                                ' With IgnoreAndPopulate, Json.NET skips values equal to a
                                ' member's default and fills absent members from their
                                ' DefaultValue attributes.
                                Dim ss As New Json.JsonSerializerSettings With {.DefaultValueHandling = Json.DefaultValueHandling.IgnoreAndPopulate}

                                ' Each NowPlayingUpdate entry is appended in turn. A failure
                                ' stops the remaining entries, but those already added are kept.
                                For Each allPcList In playlistCategories
                                    Dim allPC As List(Of MediaNowPlayingItem) = Json.JsonConvert.DeserializeObject(Of List(Of MediaNowPlayingItem))(allPcList.StringValue, ss)
                                    If allPC IsNot Nothing AndAlso allPC.Count > 0 Then
                                        .NowPlayingItems.AddRange(allPC)
                                    End If

                                Next
                            Catch ex As Exception

                            End Try
                        End If

                    Catch ex As Exception

                    End Try


                End If


                'additional text fields (including chart fields)

                If additionalFields IsNot Nothing Then
                    ' Each requested field name is matched to a writable property of the same name
                    ' on the item and filled from the column of that name. Names with no such
                    ' property are skipped silently. A value of the wrong type throws into the
                    ' outer Catch.
                    For Each fieldName In additionalFields
                        Dim prop As System.Reflection.PropertyInfo = .GetType.GetProperty(fieldName)
                        If prop IsNot Nothing AndAlso prop.CanWrite Then
                            prop.SetValue(mediaItem, SafeItem(mediaItemReader, fieldName, Nothing))
                        End If
                    Next
                End If

                'RelatedYearInfo - first release year etc
                If (additionalInfo And MediaItem.AdditionalInfoEnum.FirstReleaseYear) = MediaItem.AdditionalInfoEnum.FirstReleaseYear Then
                    Dim releaseYear As Int16 = SafeItem(Of Int16)(mediaItemReader, "FirstReleaseYear", 0)
                    ' A release year of 0 means none was stored, and FirstReleaseYear is left as
                    ' it was.
                    If releaseYear > 0 Then .FirstReleaseYear = releaseYear
                End If

                If (additionalInfo And MediaItem.AdditionalInfoEnum.Copyright) = MediaItem.AdditionalInfoEnum.Copyright Then
                    With .Copyright
                        .StartOffset = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "StartOffset", 0))
                        .CopyrightTitle = SafeItem(mediaItemReader, "CopyrightTitle", "")
                        .Performer = SafeItem(mediaItemReader, "Performer", "")
                        .RecordingNumber = SafeItem(mediaItemReader, "RecordingNumber", "")
                        .RecordLabel = SafeItem(mediaItemReader, "RecordLabel", "")
                        .ISRC = SafeItem(mediaItemReader, "ISRC", "")
                        .License = SafeItem(mediaItemReader, "License", "")
                        .Composer = SafeItem(mediaItemReader, "Composer", "")
                        .Lyricist = SafeItem(mediaItemReader, "Lyricist", "")
                        .Publisher = SafeItem(mediaItemReader, "Publisher", "")
                        .Promoter = SafeItem(mediaItemReader, "Promoter", "")
                        .Address = SafeItem(mediaItemReader, "Address", "")
                        .PRS = SafeItem(mediaItemReader, "PRS", "")
                        .TotalDuration = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "TotalDuration", 0))
                        ' A positive stored duration counts as an override. Otherwise it copies
                        ' TotalLength: stored 0 with a length of 200 s gives 200 s and no
                        ' override. This relies on TotalLength having been read earlier.
                        If .TotalDuration > TimeSpan.Zero Then
                            .HasTotalDurationOverride = True
                        Else
                            .TotalDuration = mediaItem.TotalLength
                        End If
                        .MusicDuration = TimeSpan.FromSeconds(SafeItem(Of Double)(mediaItemReader, "MusicDuration", 0))
                        If .MusicDuration > TimeSpan.Zero Then
                            .HasMusicDurationOverride = True
                        Else
                            .MusicDuration = mediaItem.TotalLength
                        End If
                        .Custom1 = SafeItem(mediaItemReader, "Custom1", Nothing)
                        .Custom2 = SafeItem(mediaItemReader, "Custom2", Nothing)
                        .Custom3 = SafeItem(mediaItemReader, "Custom3", Nothing)
                        .Custom4 = SafeItem(mediaItemReader, "Custom4", Nothing)
                    End With
                End If

                If (additionalInfo And MediaItem.AdditionalInfoEnum.HasNotes) = MediaItem.AdditionalInfoEnum.HasNotes Then
                    ' Only a flag is set from the first note reference. The note contents are
                    ' loaded only by the FullNotes block below.
                    If SafeItem(Of Integer)(mediaItemReader, "FirstNoteReference", 0) > 0 Then .HasNotes = True
                End If

                'attributes

                If (additionalInfo And MediaItem.AdditionalInfoEnum.FullAttributes) = MediaItem.AdditionalInfoEnum.FullAttributes Then
                    Try
                        ' Uses a connection of its own, because mediaItemReader is still
                        ' positioned on this row and must stay open for the columns read after
                        ' this block.
                        Using newConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                            ' Only attributes with an index of 1 or more are loaded, ordered by
                            ' station, type and index.
                            Dim commandText As String = "SELECT Stationid,AttributeType,AttributeIndex,AttributeNumber,AttributeLevel FROM MediaAttributes WHERE MediaId=@MediaId AND AttributeIndex>=1 ORDER BY StationId,AttributeType,AttributeIndex"
                            Using SqlCommand As New SqlClient.SqlCommand(commandText, newConnection)
                                SqlCommand.Parameters.AddWithValue("@MediaId", .MediaId)
                                Try
                                    Dim mDataReader As SqlDataReader

                                    mDataReader = ExecuteReaderRetry(SqlCommand, 5, 250)
                                    Do While mDataReader.Read()
                                        Dim newAttribute As New ItemAttribute
                                        With newAttribute
                                            .StationId = SafeItem(Of Integer)(mDataReader, "StationId", 0)
                                            .AttributeIndex = SafeItem(Of Integer)(mDataReader, "AttributeIndex", 0)
                                            .AttributeType = SafeItem(Of AttributeTypeInfo.AttributesTypeEnum)(mDataReader, "AttributeType", Nothing)
                                            .AttributeNumber = SafeItem(Of Integer)(mDataReader, "AttributeNumber", 0)
                                            .AttributeLevel = SafeItem(Of Integer)(mDataReader, "AttributeLevel", 0)
                                        End With
                                        .ItemAttributes.Add(newAttribute)

                                    Loop
                                    ' An error part-way through the loop keeps the attributes
                                    ' already added and abandons the rest.
                                    mDataReader.Close()
                                Catch ex As Exception

                                End Try

                            End Using

                        End Using

                    Catch ex As Exception

                    End Try

                ElseIf (additionalInfo And MediaItem.AdditionalInfoEnum.PerStationAllAttributes) = MediaItem.AdditionalInfoEnum.PerStationAllAttributes Then

                    ' PerStationAttrs holds "a" elements with s, t, i, n and l children. A
                    ' malformed entry is skipped without stopping the others, but malformed XML as
                    ' a whole fails the fill.
                    Dim allAttributes As String = SafeItem(mediaItemReader, "PerStationAttrs", "")
                    If allAttributes > "" Then
                        Dim allAttributesXml As XElement = XElement.Parse(allAttributes)
                        For Each attribute As XElement In allAttributesXml.Descendants("a")
                            Try
                                'properties: s = stationid, t = attributetype, i = index, n = number, l = level
                                Dim attributeStationId As Integer = CInt(attribute.Elements("s").Value)
                                Dim attributeType As Integer = CInt(attribute.Elements("t").Value)
                                Dim attributeIndex As Integer = CInt(attribute.Elements("i").Value)
                                Dim attributeNumber As Integer = CInt(attribute.Elements("n").Value)
                                Dim attributeLevel As Integer = CInt(attribute.Elements("l").Value)

                                Dim newAttribute As New ItemAttribute(attributeStationId, CType(attributeType, AttributeTypeInfo.AttributesTypeEnum), attributeIndex, attributeNumber, attributeLevel)
                                .ItemAttributes.Add(newAttribute)

                            Catch ex As Exception

                            End Try
                        Next

                    End If


                ElseIf (additionalInfo And MediaItem.AdditionalInfoEnum.FirstCategory) = MediaItem.AdditionalInfoEnum.FirstCategory Then

                    ' This column carries only category entries without a station. Each one is
                    ' therefore stamped with attributesStationId and the Categories type.
                    Dim allCategories As String = SafeItem(mediaItemReader, "PerStationCategories", "")
                    If allCategories > "" Then
                        Dim allAttributesXml As XElement = XElement.Parse(allCategories)
                        For Each attribute As XElement In allAttributesXml.Descendants("a")
                            Try
                                'properties (categories as category/genre pairs)): i = index, n = number, l = level
                                Dim attributeIndex As Integer = CInt(attribute.Elements("i").Value)
                                Dim attributeNumber As Integer = CInt(attribute.Elements("n").Value)
                                Dim attributeLevel As Integer = CInt(attribute.Elements("l").Value)

                                Dim newAttribute As New ItemAttribute(attributesStationId, AttributeTypeInfo.AttributesTypeEnum.Categories, attributeIndex, attributeNumber, attributeLevel)
                                .ItemAttributes.Add(newAttribute)

                            Catch ex As Exception

                            End Try
                        Next


                    End If
                End If

                ' Runs whatever the flags, so the ingest category name is filled whenever any
                ' loaded attribute gives a positive first category for attributesStationId.
                Dim categoryIndex As Integer = .GetFirstAttribute(attributesStationId, AttributeTypeInfo.AttributesTypeEnum.Categories)
                If categoryIndex > 0 Then
                    Dim categoryAttribute As StationAttribute = _MyriadDatabase.GetStationAttribute(attributesStationId, .ItemType, AttributeTypeInfo.AttributesTypeEnum.Categories, categoryIndex)
                    If categoryAttribute IsNot Nothing Then .IngestCategoryName = categoryAttribute.Description
                End If

                If (additionalInfo And MediaItem.AdditionalInfoEnum.FullNotes) = MediaItem.AdditionalInfoEnum.FullNotes Then
                    'get notes for media item
                    Try
                        ' Notes are read on a separate connection for the same reason as the
                        ' attributes, and errors keep the notes read so far.
                        Using newConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                            Dim commandText As String = "SELECT * FROM MediaNotes WHERE MediaId=@MediaId"
                            Using SqlCommand As New SqlClient.SqlCommand(commandText, newConnection)
                                SqlCommand.Parameters.AddWithValue("@MediaId", .MediaId)
                                Try
                                    Dim mDataReader As SqlDataReader

                                    mDataReader = ExecuteReaderRetry(SqlCommand, 5, 250)
                                    Do While mDataReader.Read()
                                        Dim note As New MediaNote
                                        With note

                                            .Reference = SafeItem(Of Integer)(mDataReader, "Reference", 0)
                                            .NoteType = SafeItem(Of NoteType.NotesTypeEnum)(mDataReader, "NoteType", Nothing)
                                            Dim noteStartDateUtc As Date = SafeItem(Of Date)(mDataReader, "StartDateTimeUtc", Nothing)
                                            ' A note has a date range only when StartDateTimeUtc
                                            ' is present, and it is then marked with HasDateRange.
                                            If noteStartDateUtc > Nothing Then
                                                .StartDateTime = noteStartDateUtc.ToLocalTime
                                                .EndDateTime = SafeItem(Of Date)(mDataReader, "EndDateTimeUtc", .StartDateTime.Date.AddDays(1).AddSeconds(-1)).ToLocalTime
                                                .HasDateRange = True
                                            End If
                                            ' -1 serves as the missing marker because 0 is a valid
                                            ' midnight start. For example, StartTime 3600 with no
                                            ' EndTime gives 01:00 to 23:59:59.
                                            Dim startTime As TimeSpan = TimeSpan.FromSeconds(SafeItem(Of Double)(mDataReader, "StartTime", -1))
                                            If startTime >= TimeSpan.Zero Then
                                                .StartTime = startTime
                                                .EndTime = TimeSpan.FromSeconds(SafeItem(Of Double)(mDataReader, "EndTime", New TimeSpan(23, 59, 59).TotalSeconds))
                                                .HasTimeRange = True
                                            End If
                                            .Notes = SafeItem(mDataReader, "Notes", "")
                                        End With
                                        ' After End With, .Notes refers to the media item's
                                        ' collection again, not to the note's own Notes text
                                        ' assigned just above.
                                        .Notes.Add(note)
                                    Loop
                                    mDataReader.Close()
                                Catch ex As Exception

                                End Try

                            End Using

                        End Using


                    Catch ex As Exception

                    End Try


                End If

                ' Custom fields are keyed by FieldType. Rows with a type of 0 or less are ignored,
                ' and when a type repeats, the last row read wins.
                If (additionalInfo And MediaItem.AdditionalInfoEnum.CustomFields) = MediaItem.AdditionalInfoEnum.CustomFields Then
                    'get custom fields for media item
                    Try
                        Using newConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                            Dim commandText As String = "SELECT * FROM MediaCustomFields WHERE MediaId=@MediaId"
                            Using SqlCommand As New SqlClient.SqlCommand(commandText, newConnection)
                                SqlCommand.Parameters.AddWithValue("@MediaId", .MediaId)
                                Try

                                    Using mDataReader As SqlDataReader = ExecuteReaderRetry(SqlCommand, 5, 250)
                                        Do While mDataReader.Read()
                                            Dim fieldType As Short = SafeItem(Of Short)(mDataReader, "FieldType", 0)
                                            Dim fieldValue As String = SafeItem(mDataReader, "FieldValue", "")
                                            If fieldType > 0 Then
                                                If .CustomFields.ContainsKey(fieldType) Then
                                                    .CustomFields(fieldType) = fieldValue
                                                Else
                                                    .CustomFields.Add(fieldType, fieldValue)
                                                End If
                                            End If
                                        Loop
                                        mDataReader.Close()
                                    End Using

                                Catch ex As Exception

                                End Try

                            End Using

                        End Using


                    Catch ex As Exception

                    End Try


                End If

                If (additionalInfo And MediaItem.AdditionalInfoEnum.AllImages) = MediaItem.AdditionalInfoEnum.AllImages _
                Or (additionalInfo And MediaItem.AdditionalInfoEnum.FirstImage) = MediaItem.AdditionalInfoEnum.FirstImage Then
                    ' The second argument is True when only FirstImage was requested, and False
                    ' when AllImages is set. The item's images change only if at least one is
                    ' returned.
                    Dim mediaFileLocations As List(Of MediaImage) = ReadItemImages(.MediaId, (additionalInfo And MediaItem.AdditionalInfoEnum.AllImages) <> MediaItem.AdditionalInfoEnum.AllImages)
                    If mediaFileLocations IsNot Nothing AndAlso mediaFileLocations.Count > 0 Then
                        .SetImageLocations(mediaFileLocations)
                    End If
                End If


                If (additionalInfo And MediaItem.AdditionalInfoEnum.Album) = MediaItem.AdditionalInfoEnum.Album Then 'annual charts only

                    .AlbumId = SafeItem(Of Integer)(mediaItemReader, "AlbumId", 0) 'album id of track that was rated in chart
                    .AlbumTitle = SafeItem(mediaItemReader, "AlbumTitle", "") 'album title of track that was rated in chart
                End If

                If (additionalInfo And MediaItem.AdditionalInfoEnum.AllDates) = MediaItem.AdditionalInfoEnum.AllDates Then
                    Dim deleteDateUtc As Date = SafeItem(Of Date)(mediaItemReader, "DeleteDateUtc", Nothing)
                    ' The delete date uses the same MinValue test and UTC-to-local conversion as
                    ' the other dates.
                    If deleteDateUtc > Nothing Then .DeleteDateTime = deleteDateUtc.ToLocalTime
                End If

                If (additionalInfo And MediaItem.AdditionalInfoEnum.ItemScheduling) = MediaItem.AdditionalInfoEnum.ItemScheduling Then
                    ' Scheduling comes from a separate read keyed by MediaId, with silentMode
                    ' passed through.
                    .ItemScheduling = ReadItemScheduling(.MediaId, Nothing, silentMode)
                End If

                If (additionalInfo And MediaItem.AdditionalInfoEnum.OriginalMediaLocation) = MediaItem.AdditionalInfoEnum.OriginalMediaLocation Then
                    .OriginalMediaLocation = SafeItem(mediaItemReader, "OriginalMediaLocation", Nothing)
                End If

                ' The Guid is only overwritten when the row holds a non-empty one, so the object
                ' otherwise keeps the Guid it already had.
                Dim itemGuid As Guid = SafeItem(Of Guid)(mediaItemReader, "guid", Guid.Empty)
                If itemGuid <> Guid.Empty Then .Guid = itemGuid

                ' This is an equality test, not a mask, so it runs only when DatabaseExport is the
                ' exact value of additionalInfo. Revision defaults to 1.
                If additionalInfo = MediaItem.AdditionalInfoEnum.DatabaseExport Then
                    .Revision = SafeItem(Of Integer)(mediaItemReader, "Revision", 1)
                    Select Case .ContentType
                        Case MediaItem.ContentTypesEnum.AudioFile
                            Try
                                ' For audio files, the format is read from the file at
                                ' MediaLocation. A failure leaves AudioFormat unchanged and does
                                ' not fail the fill.
                                .AudioFormat = AudioFormat.ReadFromAudioFile(.MediaLocation)
                            Catch ex As Exception

                            End Try

                    End Select
                End If

                ' Recorded last, so only a fill that reached the end records the information level
                ' that was requested.
                .InformationLevel = additionalInfo
            End With
            Return returnValue


        Catch ex As Exception
            ' Any error not caught by an inner block ends up here. Fields assigned before the
            ' error stay on the item.
            Return FillMediaItemResultEnum.Failed
        End Try


    End Function


#End Region

#End Region


End Class
