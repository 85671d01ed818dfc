' Fills a MediaItem from XML in two formats: SetXml reads a "mediaItem" element and SetLegacyXml
' reads an older "hdItem" element. Both return a boxed False for a null or wrongly named element
' and True otherwise. Most reads in SetXml pass the current backing field as the fallback, so the
' XML only has to carry what it changes, and lists are usually replaced only when the XML holds
' entries for them. DeepCopy clones through a Json.NET round trip. CreateMarkersFromTiming
' rebuilds the Markers collection from the Intro, Hook and Extro timings plus loop and now-playing
' markers, and only a non-empty marker list is serialised.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization

Imports GaldeLio.Common5

Imports Newtonsoft.Json

Partial Public Class MediaItem
  Implements INotifyPropertyChanged

  ' 2023-05-09
  Public Function SetXml(mediaItemX As XElement) As Object
    ' The function is typed As Object, so False and True come back boxed. The element name is
    ' compared in lower case, so "MediaItem" and "mediaitem" are both accepted.
    If (mediaItemX Is Nothing OrElse (mediaItemX.Name.LocalName.ToLower <> "mediaitem")) Then Return False

    ' Only the contenttype and type attributes of the root element are used, matched
    ' case-insensitively; any other attribute is ignored.
    For Each attrX In mediaItemX.Attributes
      Select Case attrX.Name.LocalName.ToLower
        Case "contenttype"
          ' ContentType is assigned only when TryParse succeeds, so an unrecognised name leaves it
          ' unchanged.
          Dim contentTypeValue As ContentTypesEnum = ContentType
          If System.Enum.TryParse(Of ContentTypesEnum)(attrX.Value, contentTypeValue) Then ContentType = contentTypeValue

        Case "type"
          Me(ItemDescriptionTypeEnum.Type) = attrX.Value

      End Select
    Next

    ' Each read of this kind passes the current backing field as its fallback argument, such as
    ' _MediaId here.
    MediaId = XmlFn.ReadSettingFromXml(Of Integer)(mediaItemX, "mediaId", _MediaId)

    Guid = XmlFn.ReadSettingFromXml(Of Guid)(mediaItemX, "guid", _Guid)

    ExternalReference = XmlFn.ReadSettingFromXml(mediaItemX, "externalReference", Nothing)

    ' If xml has location, use it ie. Old way
    If String.IsNullOrWhiteSpace(MediaLocation) Then MediaLocation = XmlFn.ReadSettingFromXml(mediaItemX, "mediaLocation", "")

    ' This is read before the CheckContentExists call that follows, so that check sees both
    ' locations as set by this XML.
    OriginalMediaLocation = XmlFn.ReadSettingFromXml(mediaItemX, "originalMediaLocation", _OriginalMediaLocation)

    ' Now path and location set, check the content exists
    CheckContentExists()

    IsSweeper = XmlFn.ReadSettingFromXml(Of Boolean)(mediaItemX, "isSweeper", _IsSweeper)

    Revision = XmlFn.ReadSettingFromXml(Of Integer)(mediaItemX, "revision", _Revision)


    ' Only the first title child is used, and the title text and id are both read from it. The id
    ' goes through Val and CInt even though it is read as an Integer.
    Dim titleX = mediaItemX.Elements(XName.Get("title", "")).FirstOrDefault
    If (titleX IsNot Nothing) Then
      ItemTitle = XmlFn.ReadSettingFromXml(titleX, "title", _ItemTitle)
      ItemTitleId = CInt(Val(XmlFn.ReadSettingFromXml(Of Integer)(titleX, "id", _ItemTitleId)))
    End If

    ForceItemSubTitle = XmlFn.ReadSettingFromXml(mediaItemX, "forceItemSubTitle", _ForceItemSubTitle)
    ItemDescription = XmlFn.ReadSettingFromXml(mediaItemX, "itemDescription", _ItemDescription)

    DisplayAs = XmlFn.ReadSettingFromXml(mediaItemX, "displayAs", _DisplayAs)
    DisplayBy = XmlFn.ReadSettingFromXml(mediaItemX, "displayBy", _DisplayBy)

    Dim albumX = mediaItemX.Elements(XName.Get("album", "")).FirstOrDefault
    If (albumX IsNot Nothing) Then
      AlbumTitle = XmlFn.ReadSettingFromXml(albumX, "title", _AlbumTitle)
      AlbumId = CInt(Val(XmlFn.ReadSettingFromXml(Of Integer)(albumX, "id", _AlbumId)))
    End If
    ' Artists are cleared only when the artists element has child elements. Children without an
    ' index attribute are skipped, Val turns a non-numeric id into 0, and an artist whose HasValue
    ' is False is dropped.
    If (mediaItemX.Elements(XName.Get("artists", "")).Elements().Any()) Then
      Artists.Clear()
      For Each xArtistX In mediaItemX.Elements(XName.Get("artists", "")).Elements().ToList
        Dim artistIndex = xArtistX.Attributes("index").FirstOrDefault
        If (artistIndex IsNot Nothing) Then
          Dim artist As New ArtistInfo(CInt(Val(XmlFn.ReadSettingFromXml(xArtistX, "id", "0"))), XmlFn.ReadSettingFromXml(xArtistX, "name", ""))
          If (artist.HasValue) Then AddArtist(artist)
        End If
      Next
    End If

    ' Get AudioFormat
    Dim audioFormatLegacy As String = XmlFn.ReadSettingFromXml(mediaItemX, "audioFormat", "")
    ' Sort it out
    If (audioFormatLegacy > "") Then
      ' A new AudioFormat is built from the legacy string only when that string is non-empty;
      ' otherwise the existing AudioFormat is kept.
      Dim _AudioFormat As New Multimedia5.AudioFormat()
      _AudioFormat.LegacySerialisation = audioFormatLegacy
      Me.AudioFormat = _AudioFormat
    End If

    BackColor = XmlFn.ReadSettingFromXml(Of System.Windows.Media.Color)(mediaItemX, "backColor", _BackColor)
    TextColor = XmlFn.ReadSettingFromXml(Of System.Windows.Media.Color)(mediaItemX, "textColor", _TextColor)

    IngestCategoryName = XmlFn.ReadSettingFromXml(mediaItemX, "categoryName", _IngestCategoryName)

    Dim itemAttributesX As ItemAttribute
    ' Each itemAttributes child is parsed into a fresh ItemAttribute, and only parses that succeed
    ' are passed to SetAttribute. The collection is not cleared first.
    For Each attributeX As XElement In mediaItemX.Elements(XName.Get("itemAttributes", "")).Elements().ToList
      itemAttributesX = New ItemAttribute
      If (itemAttributesX.SetXml(attributeX)) Then SetAttribute(itemAttributesX)
    Next

    CutId = XmlFn.ReadSettingFromXml(mediaItemX, "cutID", _CutId)

    ' Date.MinValue serves as the fallback, so a missing date or one equal to MinValue leaves
    ' StartDateTime untouched. The end and delete dates below follow the same rule.
    Dim startValue As Date = XmlFn.ReadSettingFromXml(Of Date)(mediaItemX, "startDateTime", Date.MinValue)
    If (startValue > Date.MinValue) Then
      StartDateTime = startValue
    End If

    Dim endValue As Date = XmlFn.ReadSettingFromXml(Of Date)(mediaItemX, "endDateTime", Date.MinValue)
    If (endValue > Date.MinValue) Then
      EndDateTime = endValue
    End If

    Dim deleteValue As Date = XmlFn.ReadSettingFromXml(Of Date)(mediaItemX, "deleteDateTime", Date.MinValue)
    If (deleteValue > Date.MinValue) Then
      DeleteDateTime = deleteValue
    End If

    ' The fallback is the existing year, or 0 when there is none, and only a positive result is
    ' stored. For example, an item with 1999 and no firstReleaseYear setting keeps 1999, while a 0
    ' leaves the year unset.
    Dim releaseYear As Integer = XmlFn.ReadSettingFromXml(Of Integer)(mediaItemX, "firstReleaseYear", If(_FirstReleaseYear.HasValue, _FirstReleaseYear, 0))
    If (releaseYear > 0) Then
      FirstReleaseYear = CShort(releaseYear)
    End If

    ' All timing values are read only when a timings element exists. This includes
    ' referenceLength, even though that value is read from the root element rather than from
    ' timings.
    Dim timingsX = mediaItemX.Elements(XName.Get("timings", "")).FirstOrDefault
    If (timingsX IsNot Nothing) Then
      TotalLength = XmlFn.ReadSettingFromXml(Of TimeSpan)(timingsX, "totalLength", _TotalLength)

      MediaLength.SetXml(timingsX.Elements(XName.Get("mediaLength", "")).FirstOrDefault)

      Dim extroX = timingsX.Elements(XName.Get("extro", "")).FirstOrDefault
      ' Without an extro element, the extro becomes a zero-length point at the media end that was
      ' read just above. For example, a media end of 3:20 gives an extro from 3:20 to 3:20.
      If (extroX Is Nothing) Then
        Extro.SetStartAndEnd(_MediaLength.End, _MediaLength.End)
      Else
        Extro.SetXml(extroX)
      End If

      Intro.SetXml(timingsX.Elements(XName.Get("intro", "")).FirstOrDefault)
      Hook.SetXml(timingsX.Elements(XName.Get("hook", "")).FirstOrDefault)

      Dim xLoops = timingsX.Elements(XName.Get("loops", "")) _
      .Elements(XName.Get("loopInfo", ""))
      ' Loops are cleared only when at least one loopInfo element is present, and a loop whose
      ' SetXml fails is not added.
      If (xLoops IsNot Nothing) AndAlso (xLoops.HasItems) Then
        Loops.Clear()
        For Each loopX In xLoops
          Dim loopTiming As New MediaLoopTiming
          If loopTiming.SetXml(loopX) Then Loops.Add(loopTiming)
        Next
      End If

      ReferenceLength = XmlFn.ReadSettingFromXml(Of TimeSpan)(mediaItemX, "referenceLength", _ReferenceLength)
      ' CheckTimings runs only after every timing part and ReferenceLength have been read.
      CheckTimings()
    End If


    ' Unlike CommandText on the next read, this passes the current field as its fallback, so an
    ' absent setting keeps the existing option.
    TimeStretchOption = XmlFn.ReadSettingFromXml(Of Integer)(mediaItemX, "timeStretchOption", _TimeStretchOption)


    ' The fallback is an empty string, so a missing commandText clears any existing text.
    CommandText = XmlFn.ReadSettingFromXml(mediaItemX, "commandText", "")

    Dim readId As Integer
    ' Each non-zero mediaId adds a new MediaItem built from that id. RelatedMediaItems is not
    ' cleared first, so the entries are appended to any already present.
    For Each mediaItemRelatedX In mediaItemX.Elements(XName.Get("relatedMediaItems", "")).Elements().ToList
      readId = XmlFn.ReadSettingFromXml(Of Integer)(mediaItemRelatedX, "mediaId", 0)
      If (readId <> 0) Then RelatedMediaItems.Add(New MediaItem(readId))
    Next

    Dim nowPlayingItemsX = mediaItemX.Elements(XName.Get("nowPlayingItems", "")).Elements().ToList
    ' NowPlayingItems is replaced only when the XML has entries, and an entry whose SetXml fails
    ' is left out.
    If (nowPlayingItemsX.Count > 0) Then
      NowPlayingItems.Clear()

      Dim npItemX As MediaNowPlayingItem
      For Each nowPlayingItemX In nowPlayingItemsX
        npItemX = New MediaNowPlayingItem
        If (npItemX.SetXml(nowPlayingItemX)) Then NowPlayingItems.Add(npItemX)
      Next
    End If

    Dim copyrightX = mediaItemX.Elements(XName.Get("copyright", "")).FirstOrDefault
    If (copyrightX IsNot Nothing) Then Copyright.SetXml(copyrightX)

    ' Custom Fields
    Try

      ' The outer Try means an exception outside the per-field Add stops reading custom fields,
      ' but the rest of SetXml still runs.
      For Each CustomFieldsXElement As XElement In mediaItemX.Elements(XName.Get("customFields", "")).Elements().ToList
        Dim refX = CustomFieldsXElement.Attributes("index").FirstOrDefault
        If (refX IsNot Nothing) Then
          Dim valueStr As String = XmlFn.ReadSettingFromXml(CustomFieldsXElement, "value", "")
          ' Val turns a non-numeric index into 0. A field that Add rejects, such as a repeated
          ' index, is skipped and the remaining fields are still read. Fields already added stay.
          Try
            If (valueStr > "") Then CustomFields.Add(CInt(Val(refX.Value)), valueStr)
          Catch ex As Exception
          End Try
        End If
      Next
    Catch ex As Exception
    End Try

    OutCue = XmlFn.ReadSettingFromXml(mediaItemX, "outCue", _OutCue)
    ' The current ending description is the fallback, so a missing ending setting keeps it.
    EndingDescription(ItemDescriptionTypeEnum.Type) = XmlFn.ReadSettingFromXml(mediaItemX, "ending", EndingDescription(ItemDescriptionTypeEnum.Type))

    ' If() unwraps the nullable field, so an unset created date falls back to MinValue and is then
    ' not assigned.
    Dim createdValue As Date = XmlFn.ReadSettingFromXml(Of Date)(mediaItemX, "created", If(_CreatedDateTime, Date.MinValue))
    If (createdValue > Date.MinValue) Then
      CreatedDateTime = createdValue
    End If

    Dim lastModifiedValue As Date = XmlFn.ReadSettingFromXml(Of Date)(mediaItemX, "lastModified", If(_LastModifiedDateTime, Date.MinValue))
    If (lastModifiedValue > Date.MinValue) Then
      LastModifiedDateTime = lastModifiedValue
    End If

    ' The fallback is an empty string, so a missing temporaryReference clears the existing value.
    TemporaryReference = XmlFn.ReadSettingFromXml(mediaItemX, "temporaryReference", "")

    ' Notes are appended without clearing, and a note whose SetXml fails is not added. The images
    ' loop below works the same way.
    For Each mediaNoteX In mediaItemX.Elements(XName.Get("notes", "")).Elements().ToList
      Dim mediaNote As New MediaNote
      If mediaNote.SetXml(mediaNoteX) Then Notes.Add(mediaNote)
    Next

    For Each mediaImagesX In mediaItemX.Elements(XName.Get("images", "")).Elements().ToList
      Dim mediaImage As New MediaImage
      If mediaImage.SetXml(mediaImagesX) Then ImageLocations.Add(mediaImage)
    Next

    Try

      ' A new dictionary keyed by StationId is built and assigned to ItemScheduling only after the
      ' loop ends. A repeated StationId makes Add throw, and the Catch then leaves ItemScheduling
      ' exactly as it was.
      Dim itemSchedulingX = mediaItemX.Elements(XName.Get("scheduling", "")).FirstOrDefault
      If (itemSchedulingX IsNot Nothing) Then
        Dim schedulingByStation As New Dictionary(Of Integer, MediaItemScheduling)
        For Each schedulingX In itemSchedulingX.Elements()
          Dim stationScheduling As New MediaItemScheduling()
          If stationScheduling.SetXml(schedulingX) Then
            schedulingByStation.Add(stationScheduling.StationId, stationScheduling)
          End If
        Next
        ItemScheduling = schedulingByStation
      End If

    Catch ex As Exception

    End Try

    Return True
  End Function

  ' 2024-06-30
  Public Function SetLegacyXml(hdItemX As XElement) As Object
    ' The legacy root must be named hditem, compared in lower case.
    If (hdItemX Is Nothing) OrElse (hdItemX.Name.LocalName.ToLower <> "hditem") Then Return False

    Dim reference As String = XmlFn.ReadSettingFromXml(hdItemX, "reference", "")
    ' MediaId is set only when Val of the reference is non-zero. Val reads leading digits, so
    ' "12abc" gives 12 and "abc" leaves MediaId unchanged.
    If (Val(reference) <> 0) Then
      MediaId = CInt(Val(reference))
    End If

    ItemTitle = XmlFn.ReadSettingFromXml(hdItemX, "itemTitle", "")

    Dim artistName As String
    ' Up to three artists are read, using the path strings artist[@index='1'] to
    ' artist[@index='3']. Each non-empty name is added with id 0 directly to Artists, without
    ' clearing and without AddArtist.
    For idx = 1 To 3
      artistName = XmlFn.ReadSettingFromXml(hdItemX, "artist[@index='" & idx & "']/name", "")
      If (artistName > "") Then
        Artists.Add(New ArtistInfo(0, artistName))
      End If
    Next

    ItemDescription = XmlFn.ReadSettingFromXml(hdItemX, "description[@index='" & 1 & "']", "")

    ' DeleteDateTime is assigned unconditionally here, so it becomes MinValue when kill is
    ' missing, unlike the guarded read in SetXml.
    DeleteDateTime = XmlFn.ReadSettingFromXml(Of Date)(hdItemX, "kill", Date.MinValue)

    Me.TotalLength = TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Integer)(hdItemX, "totalLength", 0))

    ' Media Length
    Dim audioLengthX = hdItemX.Elements(XName.Get("audio", "")).Where(Function(x) (x.Attributes.Any)).Select(Function(x) x).FirstOrDefault()
    If (audioLengthX IsNot Nothing) Then
      Me.MediaLength.SetStartAndEnd(TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(audioLengthX, "start", 0)),
                                    TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(audioLengthX, "end", 0)))
    Else
      ' With no usable audio element, the media spans the whole total length. For example, a
      ' totalLength of 185 gives 0:00 to 3:05.
      Me.MediaLength.SetStartAndEnd(TimeSpan.Zero, Me.TotalLength)
    End If

    ' Extro
    Dim extroX As XElement = hdItemX.Elements(XName.Get("extro", "")).Where(Function(x) (x.Attributes.Any)).Select(Function(x) x).FirstOrDefault()
    If (extroX IsNot Nothing) Then
      ' The extro always ends at MediaLength.End, so this step must come after MediaLength is set
      ' above.
      Me.Extro.SetStartAndEnd(TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(extroX, "start", 0)), Me.MediaLength.End)
    End If

    ' Intro
    Dim introX As XElement = hdItemX.Elements(XName.Get("intro", "")).Where(Function(x) (x.Attributes.Any)).Select(Function(x) x).FirstOrDefault()
    If (introX IsNot Nothing) Then
      Me.Intro.SetStartAndEnd(TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(introX, "start", 0)),
                              TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(introX, "end", 0)))
      ' The intro mid point is also in seconds and is 0 when the mid setting is missing.
      Me.Intro.Middle = TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(introX, "mid", 0))
    End If

    ' Hook
    Dim hookX As XElement = hdItemX.Elements(XName.Get("hook", "")).Where(Function(x) (x.Attributes.Any)).Select(Function(x) x).FirstOrDefault()
    If (hookX IsNot Nothing) Then
      Me.Hook.SetStartAndEnd(TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(hookX, "start", 0)),
                             TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Single)(hookX, "end", 0)))
    End If

    Me.Ending = GetEndingFromString((XmlFn.ReadSettingFromXml(hdItemX, "endType", "")), ItemDescriptionTypeEnum.Type)

    Me.MediaLocation = (XmlFn.ReadSettingFromXml(hdItemX, "uncFilename", ""))

    Me.CutId = (XmlFn.ReadSettingFromXml(hdItemX, "cutID", ""))

    ' The year is always assigned, so a missing year sets 0 rather than keeping the existing
    ' value.
    FirstReleaseYear = CShort(XmlFn.ReadSettingFromXml(Of Integer)(hdItemX, "year", 0))

    ' Each non-empty notes field becomes a MediaNote of its own type: studio notes are Presenter,
    ' DAB notes are DigitalRadio and web notes are Web.
    Dim noteText As String = XmlFn.ReadSettingFromXml(hdItemX, "studioNotes", "")
    If noteText > "" Then Me.Notes.Add(New MediaNote(noteText, NoteType.NotesTypeEnum.Presenter))

    noteText = XmlFn.ReadSettingFromXml(hdItemX, "dabNotes", "")
    If noteText > "" Then Me.Notes.Add(New MediaNote(noteText, NoteType.NotesTypeEnum.DigitalRadio))

    noteText = XmlFn.ReadSettingFromXml(hdItemX, "webNotes", "")
    If noteText > "" Then Me.Notes.Add(New MediaNote(noteText, NoteType.NotesTypeEnum.Web))

    Return True

  End Function

  ' 2023-06-30
  Public Function DeepCopy() As MediaItem
    ' The copy is made by serialising to JSON and reading it back, so only what Json.NET writes is
    ' carried over. IgnoreAndPopulate leaves default values out of the text and fills them back in
    ' when reading.
    Return JsonConvert.DeserializeObject(Of MediaItem)(JsonConvert.SerializeObject(Me,
    New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate}))
  End Function

  <DataMember(EmitDefaultValue:=False)>
  Public Property InformationLevel As AdditionalInfoEnum
    Get
      Return _InformationLevel
    End Get
    Set(ByVal value As AdditionalInfoEnum)
      ' PropertyChanged is raised only when the value actually changes.
      If (_InformationLevel.Equals(value)) Then Return
      _InformationLevel = value
      NotifyPropertyChanged(NameOf(InformationLevel))
    End Set
  End Property

  ''' <summary>
  ''' if a mediaitem is unpacked from the database( meaning that we have all the database info) this should be set to true, else this should be false.
  ''' <para>Default value is set to true since on-air info is displayed only if this value is set to true and some of the
  ''' MediaItem instances created via Constructor are supposed to be Database lookups (this is the old way of doing this e.g. rotation at startup )</para>
  ''' <para>due to legacy reasons SavedInDatabase is deserialised from a field called "FromDb" </para>
  ''' </summary>
  <DataMember(EmitDefaultValue:=False, Name:="FromDb")>
  Public Property SavedInDatabase As Boolean
    Get
      Return _SavedInDatabase
    End Get
    Set(Value As Boolean)
      If (_SavedInDatabase.Equals(Value)) Then Return
      _SavedInDatabase = Value
      NotifyPropertyChanged(NameOf(SavedInDatabase))
    End Set
  End Property

  Public Property TemporaryReference() As String
    Get
      Return _TemporaryReference
    End Get
    Set(ByVal value As String)
      ' A Nothing field always counts as a change, so assigning Nothing to a Nothing reference
      ' still raises PropertyChanged.
      If (_TemporaryReference Is Nothing) OrElse (Not _TemporaryReference.Equals(value)) Then
        _TemporaryReference = value
        NotifyPropertyChanged(NameOf(TemporaryReference))
      End If
    End Set
  End Property

  Public Property Markers As ObservableCollection(Of MediaItemMark)
    Get
      ' The collection is created the first time it is read, so callers never get Nothing from
      ' Markers.
      If (_Markers Is Nothing) Then _Markers = New ObservableCollection(Of MediaItemMark)
      Return _Markers
    End Get
    Private Set(value As ObservableCollection(Of MediaItemMark))
      ' The setter is Private, so callers change the collection's contents rather than replacing
      ' it.
      If (_Markers Is Nothing) OrElse (Not _Markers.Equals(value)) Then
        _Markers = value
        NotifyPropertyChanged(NameOf(Markers))
      End If
    End Set
  End Property
  ''' <summary>
  ''' Data contracts serialise the collection under the name Markers through this property. It
  ''' returns Nothing for an empty list, which lets EmitDefaultValue False omit it. Its setter
  ''' writes the field without raising any notification.
  ''' </summary>
  <DataMember(Name:="Markers", EmitDefaultValue:=False)>
  Private Property MarkersSerializer As ObservableCollection(Of MediaItemMark)
    Get
      If (_Markers IsNot Nothing) AndAlso (_Markers.Count > 0) Then
        Return _Markers
      End If

      Return Nothing
    End Get
    Set(value As ObservableCollection(Of MediaItemMark))
      _Markers = value
    End Set
  End Property
  ''' <summary>
  ''' Json.NET calls ShouldSerializeMarkers, following its ShouldSerialize naming pattern, and
  ''' writes Markers only when the list has entries.
  ''' </summary>
  Public Function ShouldSerializeMarkers() As Boolean
    Return (_Markers IsNot Nothing) AndAlso (_Markers.Count > 0)
  End Function

  ' 2023-02-26
  Public Function CreateMarkersFromTiming() As Boolean
    ' When reomoving notes, a system like this seems to be better than "Markers.Remove"... we'll know for sure with time
    Me.Markers.Clear()

    ' The markers are already cleared at this point, so media with no positive length ends up with
    ' an empty list and the method returns False.
    If (_MediaLength.Length <= TimeSpan.Zero) Then Return False

    ' ---------
    ' Now markers.. start time should be within the media timings

    ' Intro
    If (_Intro IsNot Nothing) Then
      ' An intro marker is added only when the intro has a length, and it spans the intro's start
      ' and length.
      If (_Intro.HasLength) Then
        Dim marker As New MediaItemMark(MediaItemMark.MarkType.Intro)

        ' Set it up
        marker.StartTime = _Intro.Start
        marker.Length = _Intro.Length
        marker.Title = "Intro"
        marker.MarkerColor = MyriadTimingColors.IntroWpf

        ' Add...
        Me.Markers.Add(marker)
      End If

      ' mid mark
      If (_Intro.Middle > TimeSpan.Zero) Then
        ' The mid point is a separate Intro-type marker with zero length, and it is added whether
        ' or not the intro itself has a length.
        Dim markerMid As New MediaItemMark(MediaItemMark.MarkType.Intro)

        ' Set it up
        markerMid.StartTime = _Intro.Middle
        markerMid.Length = TimeSpan.Zero
        markerMid.Title = "Intro Mid"
        markerMid.MarkerColor = MyriadTimingColors.IntroMidWpf

        ' Add...
        Me.Markers.Add(markerMid)
      End If
    End If

    ' Hook
    If (_Hook IsNot Nothing AndAlso _Hook.HasLength) Then
      Dim marker As New MediaItemMark(MediaItemMark.MarkType.Hook)

      ' Set it up
      marker.StartTime = _Hook.Start
      marker.Length = _Hook.Length
      marker.Title = "Hook"
      marker.MarkerColor = MyriadTimingColors.HookWpf

      ' Add...
      Me.Markers.Add(marker)
    End If

    ' Extro
    If (_Extro IsNot Nothing) AndAlso (_Extro.HasLength) Then
      ' The extro is shown as a zero-length point at its start, even though the extro itself has a
      ' length.
      Dim marker As New MediaItemMark(MediaItemMark.MarkType.Extro)

      ' Set it up
      marker.StartTime = _Extro.Start
      marker.Length = TimeSpan.Zero
      marker.Title = "Extro"
      marker.MarkerColor = MyriadTimingColors.ExtroWpf


      ' Add...
      Me.Markers.Add(marker)
    End If


    ' Loops
    UpdateLoopMarkers()

    ' Now Play list
    UpdateNowPlayingItemMarkers()

    ' Loop and now-playing markers are added by the two Update calls above after the fixed
    ' markers, so they come later in the collection.
    Return True
  End Function

End Class
