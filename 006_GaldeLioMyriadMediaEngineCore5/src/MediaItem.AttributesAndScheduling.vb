' Manages a media item's per-station attributes and scheduling records, its ending and out-cue
' descriptions, its validity window and its title, album and artist details. Attributes are kept
' in the ItemAttributes collection, grouped by station and attribute type, with a 1-based
' AttributeIndex inside each group that the add and remove methods keep in order. Scheduling is
' held in memory as a dictionary keyed by station, but serialized as a flat list of non-default
' entries. Most setters compare against the backing field and raise PropertyChanged only on a real
' change, sometimes also for derived properties such as IsValidForNow, Summary and ArtistNames.
' Private serializer properties emit blank values as Nothing so that EmitDefaultValue:=False
' leaves them out.
Imports GaldeLio.Common5
Imports System.IO
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Security.Cryptography
Imports System.Collections.Specialized

Partial Public Class MediaItem
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Upserts by AttributeId: a Nothing argument is ignored, a new id is appended as given, and an
  ''' existing match only has its number and level overwritten, so its station, type and index stay
  ''' as they were.
  ''' </summary>
  Public Sub SetAttribute(attr As ItemAttribute)
    If attr Is Nothing Then Return
    Dim existingItem = ItemAttributes.Where(Function(a) a.AttributeId.Equals(attr.AttributeId)).FirstOrDefault

    If existingItem Is Nothing Then
      ItemAttributes.Add(attr)
    Else
      existingItem.AttributeNumber = attr.AttributeNumber
      existingItem.AttributeLevel = attr.AttributeLevel
    End If

  End Sub

  ''' <summary>
  ''' Adds an attribute with the specified number, with index set to (highest index for that type) + 1. Returns the new attribute if created, or Nothing if already present
  ''' </summary>
  Public Function AddAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As ItemAttribute
    If HasAttribute(stationId, attributeType, attributeNumber) Then
      Return Nothing
    Else
      ' FirstOrDefault yields 0 when the group is empty, so the first attribute gets index 1; with
      ' indices 1, 2 and 3 already present the new one gets 4.
      Dim newIndex = (From a In ItemAttributes
                      Where a.StationId = stationId AndAlso a.AttributeType = attributeType
                      Order By a.AttributeIndex Descending
                      Select a.AttributeIndex).FirstOrDefault

      Dim newAttr As New ItemAttribute(stationId, attributeType, newIndex + 1, attributeNumber)
      ItemAttributes.Add(newAttr)
      Return newAttr
    End If
  End Function

  ''' <summary>
  ''' Unlike the three-argument overload, this one matches on station plus ItemAttributeNumber,
  ''' which is computed from type and number. An existing match only has its level updated, and the
  ''' method still returns Nothing in that case.
  ''' </summary>
  Public Function AddAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer, attributeLevel As Integer) As ItemAttribute
    Dim existingAttribute = (From a In ItemAttributes
                             Where a.StationId = stationId AndAlso
                               a.ItemAttributeNumber = ItemAttribute.ComputeItemAttributeNumber(attributeType, attributeNumber)
                             Select a).FirstOrDefault
    If existingAttribute IsNot Nothing Then
      existingAttribute.AttributeLevel = attributeLevel
      Return Nothing
    End If
    Dim newIndex = (From a In ItemAttributes
                    Where a.StationId = stationId AndAlso a.AttributeType = attributeType
                    Order By a.AttributeIndex Descending
                    Select a.AttributeIndex).FirstOrDefault

    Dim newAttr As New ItemAttribute(stationId, attributeType, newIndex + 1, attributeNumber, attributeLevel)
    ItemAttributes.Add(newAttr)
    Return newAttr
  End Function

  Public Sub RemoveAllAttributes(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum)
    ' ToList takes a snapshot, so removing items from ItemAttributes inside the loop does not
    ' disturb the sequence being enumerated.
    Dim attrs = (From a In ItemAttributes
                 Where a.StationId = stationId AndAlso
               a.AttributeType = attributeType
                 Order By a.AttributeIndex).ToList
    If attrs IsNot Nothing Then
      For Each attr In attrs
        ItemAttributes.Remove(attr)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Removes an attribute with the specified number. Remaining attributes are reordered to fill in the gap
  ''' </summary>
  Public Function RemoveAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Boolean
    If Not HasAttribute(stationId, attributeType, attributeNumber) Then Return False

    ' The group is sorted by index so that the loop below can renumber the survivors into a
    ' gap-free 1..n order.
    Dim attrs = (From a In ItemAttributes
                 Where a.StationId = stationId AndAlso a.AttributeType = attributeType
                 Order By a.AttributeIndex).ToList

    ' p is both the 1-based position in attrs and the index to assign. After a removal p stays the
    ' same because the next item shifts into that slot. For example, indices 1, 2, 3, 4 with the
    ' match at 2 end up as 1, 2, 3, and every entry with that number is removed, not only the
    ' first.
    Dim p = 1
    While p <= attrs.Count
      Dim attr = attrs(p - 1)
      If attr.AttributeNumber = attributeNumber Then
        ItemAttributes.Remove(attr)
        attrs.RemoveAt(p - 1)
      Else
        If attr.AttributeIndex <> p Then attr.AttributeIndex = p
        p += 1
      End If
    End While
    Return True
  End Function

  ''' <summary>
  '''  The source ingest category name, from the ingest source file (if applicable). Generic module only. 
  ''' </summary>
  Public Property IngestCategoryName As String
    Get
      Return _IngestCategoryName
    End Get
    Set(value As String)
      ' When the current value is Nothing, the assignment and the notification always happen,
      ' whatever the new value is.
      If _IngestCategoryName Is Nothing OrElse Not _IngestCategoryName.Equals(value) Then
        _IngestCategoryName = value
        NotifyPropertyChanged(NameOf(IngestCategoryName))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Follows the ShouldSerialize naming pattern that XmlSerializer honours; whitespace-only names
  ''' count as absent.
  ''' </summary>
  Public Function ShouldSerializeIngestCategoryName() As Boolean
    Return Not String.IsNullOrWhiteSpace(_IngestCategoryName)
  End Function

  ''' <summary>
  ''' The DataContract path goes through this private property, which returns Nothing for blank text
  ''' so the member is omitted. Its setter writes the field directly and raises no change
  ''' notification during deserialization.
  ''' </summary>
  <DataMember(Name:="IngestCategoryName", EmitDefaultValue:=False)>
  Private Property IngestCategoryNameSerializer As String
    Get
      If ShouldSerializeIngestCategoryName() Then
        Return _IngestCategoryName
      Else
        Return Nothing
      End If
    End Get
    Set(value As String)
      _IngestCategoryName = value
    End Set
  End Property

  ''' <summary>
  ''' Wired through Handles, so any add, remove or replace in the attribute collection is reported
  ''' as a change to ItemAttributes itself.
  ''' </summary>
  Private Sub _ItemAttributes_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _ItemAttributes.CollectionChanged
    NotifyPropertyChanged(NameOf(ItemAttributes))
  End Sub

  Public Property ItemScheduling As Dictionary(Of Integer, MediaItemScheduling)
    Get
      Return _ItemScheduling
    End Get
    Set(value As Dictionary(Of Integer, MediaItemScheduling))
      ' Equals here is reference equality on the dictionary, so changing entries inside the same
      ' dictionary raises no notification.
      If _ItemScheduling Is Nothing OrElse Not _ItemScheduling.Equals(value) Then
        _ItemScheduling = value
        NotifyPropertyChanged(NameOf(ItemScheduling))
      End If
    End Set
  End Property

  <DataMember(Name:="Scheduling", EmitDefaultValue:=False)>
  Private Property ItemSchedulingSerializer As List(Of MediaItemScheduling)
    Get
      ' Flattens the dictionary to a list and drops entries still at defaults. If nothing remains
      ' it returns Nothing, so the Scheduling member is not written at all.
      If _ItemScheduling Is Nothing OrElse _ItemScheduling.Count = 0 Then Return Nothing
      Dim result As New List(Of MediaItemScheduling)
      For Each kvp In _ItemScheduling
        'Only add if not set to defaults
        If kvp.Value.CheckIsSetToDefaults() = False Then
          result.Add(kvp.Value)
        End If
      Next
      If result.Count = 0 Then Return Nothing Else Return result
    End Get
    Set(value As List(Of MediaItemScheduling))
      ' Rebuilds the dictionary keyed by each entry's StationId. A Nothing list gives an empty
      ' dictionary, and two entries with the same StationId make Dictionary.Add throw an
      ' ArgumentException.
      Dim items As New Dictionary(Of Integer, MediaItemScheduling)
      If value IsNot Nothing Then
        For Each x In value
          items.Add(x.StationId, x)
        Next
      End If
      _ItemScheduling = items
    End Set
  End Property

  Public Function GetScheduling(stationId As Integer, createIfMissing As Boolean) As MediaItemScheduling
    ' With no dictionary at all, Nothing is returned even when createIfMissing is True; creation
    ' only happens once a dictionary exists.
    If _ItemScheduling Is Nothing Then Return Nothing
    If Not _ItemScheduling.ContainsKey(stationId) Then
      If createIfMissing = False Then Return Nothing
      Dim newIS As New MediaItemScheduling(stationId)
      ' The new entry is added in place to the same dictionary the property returns, so no
      ' ItemScheduling change notification is raised.
      ItemScheduling.Add(stationId, newIS)
      Return newIS
    Else
      Return _ItemScheduling(stationId)
    End If
  End Function

  Public Function IsItemSchedulingInhibited(stationId As Integer) As Boolean
    Dim itemScheduling = GetScheduling(stationId, False)
    ' A station with no scheduling entry is treated as not inhibited.
    If itemScheduling Is Nothing Then Return False Else Return itemScheduling.SchedulingInhibited
  End Function

  Public ReadOnly Property IsItemTypeSchedulable As Boolean
    Get
      Return GetIsItemTypeSchedulable(ItemType)
    End Get
  End Property

  ''' <summary>
  ''' Only Link and Song items are schedulable; every other item type returns False.
  ''' </summary>
  Public Shared Function GetIsItemTypeSchedulable(itemType As MediaItemTypes) As Boolean
    Select Case itemType
      Case MediaItemTypes.Link, MediaItemTypes.Song
        Return True
      Case Else
        Return False
    End Select
  End Function

  Public ReadOnly Property IsItemTypeCategorisable As Boolean
    Get
      Return GetIsItemTypeCategorisable(ItemType)
    End Get
  End Property

  ''' <summary>
  ''' Audio, Video, Song and NewsMedia items can be categorised.
  ''' </summary>
  Public Shared Function GetIsItemTypeCategorisable(itemType As MediaItemTypes) As Boolean
    Select Case itemType
      Case MediaItemTypes.Audio, MediaItemTypes.Video, MediaItemTypes.Song, MediaItemTypes.NewsMedia
        Return True
      Case Else
        Return False
    End Select
  End Function

  Public ReadOnly Property ItemTypeHasExtendedAttributes As Boolean
    Get
      Return GetItemTypeHasExtendedAttributes(ItemType)
    End Get
  End Property

  ''' <summary>
  ''' Extended attributes are allowed for the same two types that are schedulable, Link and Song.
  ''' </summary>
  Public Shared Function GetItemTypeHasExtendedAttributes(itemType As MediaItemTypes) As Boolean
    Select Case itemType
      Case MediaItemTypes.Link, MediaItemTypes.Song
        Return True
      Case Else
        Return False
    End Select
  End Function

  Public ReadOnly Property ItemTypeHasTagAttributes As Boolean
    Get
      Return GetItemTypeHasTagAttributes(ItemType)
    End Get
  End Property

  ''' <summary>
  ''' Tag attributes apply to Audio, Video and Song items.
  ''' </summary>
  Public Shared Function GetItemTypeHasTagAttributes(itemType As MediaItemTypes) As Boolean
    Select Case itemType
      Case MediaItemTypes.Audio, MediaItemTypes.Video, MediaItemTypes.Song
        Return True
      Case Else
        Return False
    End Select
  End Function

  ''' <summary>
  ''' Is the item a sweeper, or from a sweeper or tag section of the playlist
  ''' </summary>
  <DataMember(EmitDefaultValue:=False)>
  Public Property IsSweeper As Boolean
    Get
      Return _IsSweeper
    End Get
    Set(value As Boolean)
      If Not _IsSweeper.Equals(value) Then
        _IsSweeper = value
        NotifyPropertyChanged(NameOf(IsSweeper))
      End If
    End Set
  End Property

  ''' <summary>
  ''' The phrase that describes how the item ends (eg fades, sustains, has intro, cuts, etc)
  ''' </summary>
  <DataMember(EmitDefaultValue:=False)>
  Public Property Ending As MediaEndingEnum
    Get
      Return _Ending
    End Get
    Set(value As MediaEndingEnum)
      If Not _Ending.Equals(value) Then
        _Ending = value
        NotifyPropertyChanged(NameOf(Ending))
      End If
    End Set
  End Property

  ''' <summary>
  ''' The optional parameter picks the text form. The setter parses text into the enum and writes
  ''' the field directly, so unlike Ending it raises no PropertyChanged.
  ''' </summary>
  Public Property EndingDescription(Optional descriptionType As ItemDescriptionTypeEnum = ItemDescriptionTypeEnum.Abbrev) As String
    Get
      Return GetEndingAsString(_Ending, descriptionType)
    End Get
    Set(value As String)
      _Ending = GetEndingFromString(value, descriptionType)
    End Set
  End Property

  Public Shared Function GetEndingAsString(endType As MediaEndingEnum, descriptionType As ItemDescriptionTypeEnum) As String
    Select Case endType
      Case MediaItem.MediaEndingEnum.SlowFade
        ' Choose is 1-based, hence the + 1: a descriptionType with numeric value 2 selects the
        ' third string, so Sustain becomes "Sustain". A value outside the four choices makes
        ' Choose return Nothing.
        Return Choose(descriptionType + 1, "SF", "Slow", "Slow Fade", "slowFade")
      Case MediaItem.MediaEndingEnum.Sustain
        Return Choose(descriptionType + 1, "S", "Sust", "Sustain", "sustain")
      Case MediaItem.MediaEndingEnum.Fades
        Return Choose(descriptionType + 1, "F", "Fade", "Fades", "fades")
      Case MediaItem.MediaEndingEnum.Ends
        Return Choose(descriptionType + 1, "E", "End", "Ends", "end")
      Case MediaItem.MediaEndingEnum.NonSpecific
        ' NonSpecific has a text form only for FileLookup ("nonSpecific"); every other form gives
        ' an empty string.
        If descriptionType = ItemDescriptionTypeEnum.FileLookup Then
          Return "nonSpecific"
        Else
          Return ""
        End If
      Case Else
        Return ""
    End Select
  End Function

  Public Shared Function GetEndingFromString(newValue As String, descriptionType As ItemDescriptionTypeEnum) As MediaEndingEnum
    ' Matching is case-insensitive through ToUpper, so the lowercase forms produced above parse
    ' back: "slowFade" becomes "SLOWFADE", which maps to SlowFade. Any unrecognised text,
    ' including "nonSpecific" and "", maps to NonSpecific.
    Select Case newValue.ToUpper
      Case "SF", "SLOW", "SLOW FADE", "SLOW FADES", "SLOWFADE"
        Return MediaEndingEnum.SlowFade
      Case "F", "FADE", "FADES"
        Return MediaEndingEnum.Fades
      Case "S", "SUST", "SUSTAIN"
        Return MediaEndingEnum.Sustain
      Case "E", "END", "ENDS"
        Return MediaEndingEnum.Ends
      Case Else
        Return MediaEndingEnum.NonSpecific
    End Select
  End Function

  ''' <summary>
  ''' The "out cue" attribute, if present. Recognised cue/attribute strings are Beat, Mix, Instrumental or None in Generic module
  ''' </summary>
  Public Property OutCue As String
    Get
      Return _OutCue
    End Get
    Set(value As String)
      ' Follows the same change test as IngestCategoryName, so a Nothing current value always
      ' leads to assignment and notification.
      If _OutCue Is Nothing OrElse Not _OutCue.Equals(value) Then
        _OutCue = value
        NotifyPropertyChanged(NameOf(OutCue))
      End If
    End Set
  End Property

  Public Function ShouldSerializeOutCue() As Boolean
    Return Not String.IsNullOrWhiteSpace(_OutCue)
  End Function

  ''' <summary>
  ''' As with the ingest category, whitespace-only cues are sent as Nothing and omitted, and the
  ''' setter skips notification.
  ''' </summary>
  <DataMember(Name:="OutCue", EmitDefaultValue:=False)>
  Private Property OutCueSerializer As String
    Get
      If ShouldSerializeOutCue() Then
        Return _OutCue
      Else
        Return Nothing
      End If
    End Get
    Set(value As String)
      _OutCue = value
    End Set
  End Property

  ''' <summary>
  ''' The time (UTC) at which this item is scheduled to start playing
  ''' </summary>
  <DataMember(EmitDefaultValue:=False)>
  Public Property StartDateTime As Date?
    Get
      Return _StartDateTime
    End Get
    Set(value As Date?)
      ''need to trim value to seconds
      If value IsNot Nothing Then
        ' Truncate with a one-second span is applied before the equality test, so values that
        ' differ only below that step count as no change and raise no events.
        value = value.Value.Truncate(TimeSpan.FromSeconds(1))
      End If
      If Not _StartDateTime.Equals(value) Then
        _StartDateTime = value
        NotifyPropertyChanged(NameOf(StartDateTime))
        ' IsValidForNow is computed from the start and end times, so bindings to it are told to
        ' refresh whenever the start changes.
        NotifyPropertyChanged(NameOf(IsValidForNow))
      End If
    End Set
  End Property

  ''' <summary>
  ''' The time (UTC) at which this item ends
  ''' </summary>
  <DataMember(EmitDefaultValue:=False)>
  Public Property EndDateTime As Date?
    Get
      Return _EndDateTime
    End Get
    Set(value As Date?)
      ''need to trim value to seconds
      If value IsNot Nothing Then
        value = value.Value.Truncate(TimeSpan.FromSeconds(1))
      End If

      If Not _EndDateTime.Equals(value) Then
        _EndDateTime = value
        NotifyPropertyChanged(NameOf(EndDateTime))
        ' The end bound also feeds IsValidForNow.
        NotifyPropertyChanged(NameOf(IsValidForNow))
      End If
    End Set
  End Property

  Public Function IsValidForDateTime(testDateTimeUtc As Date?) As Boolean
    ' A missing test time is treated as always valid.
    If testDateTimeUtc Is Nothing Then Return True

    ' Both bounds are inclusive and each missing bound is open. The stored times go through
    ' ToUniversalTime, which leaves Utc-kind values unchanged and converts Local or Unspecified
    ' ones, while the test value is used as is. For a window from 10:00:00 to 11:00:00, a test at
    ' 11:00:00 is valid and one at 11:00:01 is not.
    If StartDateTime IsNot Nothing AndAlso testDateTimeUtc < StartDateTime.Value.ToUniversalTime Then Return False
    If EndDateTime IsNot Nothing AndAlso testDateTimeUtc > EndDateTime.Value.ToUniversalTime Then Return False
    Return True

  End Function
  Public ReadOnly Property IsValidForNow As Boolean
    Get
      ' Evaluated afresh on every read against the current UTC clock, so the result can change
      ' over time with no notification unless start or end is set.
      Return IsValidForDateTime(Date.UtcNow)
    End Get
  End Property

  <DataMember(EmitDefaultValue:=False)>
  Public Property DeleteDateTime As Date?
    Get
      Return _DeleteDateTime
    End Get
    Set(value As Date?)
      ' Unlike StartDateTime and EndDateTime, the delete, created and modified times are stored
      ' without truncation.
      If Not _DeleteDateTime.Equals(value) Then
        _DeleteDateTime = value
        NotifyPropertyChanged(NameOf(DeleteDateTime))
      End If
    End Set
  End Property

  <DataMember(EmitDefaultValue:=False)>
  Public Property CreatedDateTime As Date?
    Get
      Return _CreatedDateTime
    End Get
    Set(value As Date?)
      If Not _CreatedDateTime.Equals(value) Then
        _CreatedDateTime = value
        NotifyPropertyChanged(NameOf(CreatedDateTime))
      End If
    End Set
  End Property

  ''' <summary>
  ''' The serialized member name differs from the property name, so renaming the property does not
  ''' change the wire format.
  ''' </summary>
  <DataMember(EmitDefaultValue:=False, Name:="LastModDateTime")>
  Public Property LastModifiedDateTime As Date?
    Get
      Return _LastModifiedDateTime
    End Get
    Set(value As Date?)
      If Not _LastModifiedDateTime.Equals(value) Then
        _LastModifiedDateTime = value
        NotifyPropertyChanged(NameOf(LastModifiedDateTime))
      End If
    End Set
  End Property

  <DataMember(EmitDefaultValue:=False, Name:="TitleId")>
  Public Property ItemTitleId As Integer
    Get
      Return _ItemTitleId
    End Get
    Set(value As Integer)
      If Not _ItemTitleId.Equals(value) Then
        _ItemTitleId = value
        NotifyPropertyChanged(NameOf(ItemTitleId))
      End If
    End Set
  End Property

  ''' <summary>
  '''  The track title; may be written with suffixes to show whether it is remixed, instrumental etc. 
  ''' </summary>
  <DataMember(EmitDefaultValue:=False, Name:="Title")>
  Public Property ItemTitle As String
    Get
      Return _ItemTitle
    End Get
    Set(value As String)
      If _ItemTitle Is Nothing OrElse Not _ItemTitle.Equals(value) Then
        _ItemTitle = value
        NotifyPropertyChanged(NameOf(ItemTitle))
        'For convenience
        NotifyPropertyChanged(NameOf(Summary))
      End If
    End Set
  End Property

  <DataMember(EmitDefaultValue:=False)>
  Public Property AlbumId As Integer
    Get
      Return _AlbumId
    End Get
    Set(value As Integer)
      If Not _AlbumId.Equals(value) Then
        _AlbumId = value
        NotifyPropertyChanged(NameOf(AlbumId))
      End If
    End Set
  End Property

  <DataMember(EmitDefaultValue:=False)>
  Public Property AlbumTitle As String
    Get
      Return _AlbumTitle
    End Get
    Set(value As String)
      If _AlbumTitle Is Nothing OrElse Not _AlbumTitle.Equals(value) Then
        _AlbumTitle = value
        NotifyPropertyChanged(NameOf(AlbumTitle))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Artists, the joined names and the subtitle all depend on this collection, so any change inside
  ''' it refreshes all three.
  ''' </summary>
  Private Sub _Artists_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Artists.CollectionChanged
    NotifyPropertyChanged(NameOf(Artists))
    NotifyPropertyChanged(NameOf(ArtistNames))
    NotifyPropertyChanged(NameOf(ItemSubTitle))
  End Sub

  <DataMember(EmitDefaultValue:=False)>
  Public Property Artists As ObservableCollection(Of ArtistInfo)
    Get
      ' Created lazily so callers can add artists without a null check. Because the field is wired
      ' through Handles, assigning it moves the CollectionChanged handler to the new collection.
      If _Artists Is Nothing Then
        _Artists = New ObservableCollection(Of ArtistInfo)
      End If
      Return _Artists

    End Get
    Set(value As ObservableCollection(Of ArtistInfo))
      If _Artists Is Nothing OrElse Not _Artists.Equals(value) Then
        _Artists = value
        NotifyPropertyChanged(NameOf(Artists))
        NotifyPropertyChanged(NameOf(ArtistNames))
        NotifyPropertyChanged(NameOf(ItemSubTitle))
      End If
    End Set
  End Property

  ''' <summary>
  ''' An empty or never-created artist list is left out of XmlSerializer output.
  ''' </summary>
  Public Function ShouldSerializeArtists() As Boolean
    Return (_Artists IsNot Nothing AndAlso _Artists.Count > 0)
  End Function

  Public Shared Function GetArtistNames(artists As ObservableCollection(Of ArtistInfo)) As String
    If artists IsNot Nothing Then
      ' In Visual Basic, the comparison > "" treats Nothing as an empty string, so names that are
      ' Nothing or empty are skipped. For example, "A", "" and "B" give "A, B".
      Return String.Join(", ", (From a In artists
                                Where a.ArtistName > ""
                                Select a.ArtistName).ToArray)
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' All artist names, delimited by commas, or empty string
  ''' </summary>
  Public Overridable ReadOnly Property ArtistNames As String
    Get
      ' Reads the field directly so that asking for names does not create an empty collection;
      ' with no collection the result is "".
      Return GetArtistNames(_Artists)
    End Get
  End Property

  Public Sub AddArtist(id As Integer, name As String)
    ' Wraps the id and name in an ArtistInfo and passes it to the ArtistInfo overload, which does
    ' the actual adding.
    AddArtist(New ArtistInfo(id, name))
  End Sub

  Public Sub AddArtist(id As Integer, name As String, verified As Integer?)
    AddArtist(New ArtistInfo(id, name, verified))
  End Sub

End Class
