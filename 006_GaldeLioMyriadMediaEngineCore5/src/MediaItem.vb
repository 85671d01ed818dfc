' Defines one media item's data contract: identity, content type, file locations, existence state,
' item type, attributes and timing fields, each exposed through properties that raise
' PropertyChanged only when the value really changes. Where a stored value should be left out of
' the output when empty or default, a private serializer property carries the DataMember instead
' of the public one and returns Nothing. The file-existence state is computed lazily: reading
' ContentExists or LocalContentExists calls CheckContentExists, which reads the content type and
' both locations. Construction and deserialization both run InitValues, and the OnDeserializing
' and OnDeserialized hooks rebuild the timing objects once all members have been read.
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports Newtonsoft.Json
Imports System.Windows.Media

''' <summary>
''' The root class that holds all the details about a media item.
''' </summary>
''' <remarks>Collections should never be instantiated lazily here, as doing so will allow serialisation in WCF to work correctly.</remarks>
<DataContract()>
Partial Public Class MediaItem
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setters pass names explicitly and sometimes raise several, so bindings on derived properties
    ''' refresh too; the CallerMemberName default only applies when a caller omits the name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' True only between OnDeserializingMethod and OnDeserializedMethod, so code in this class can
    ''' tell a member being read from the stream apart from a normal assignment.
    ''' </summary>
    Private _DeserializingInProgress As Boolean

    <DataMember(EmitDefaultValue:=False)>
    Public Property MediaId() As Integer
        Get
            Return _MediaId
        End Get
        Set(ByVal value As Integer)
            ' A changed MediaId also raises a notification named Summary, so anything bound to
            ' Summary refreshes when the ID changes.
            If value <> _MediaId Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")
                NotifyPropertyChanged("Summary")
            End If
        End Set
    End Property
    Dim _MediaId As Integer

    <DataMember(EmitDefaultValue:=False)>
    Public Property CutId As String
        Get
            Return _CutId
        End Get
        Set(value As String)
            ' When the current value is Nothing the setter always assigns and notifies, even if
            ' the new value is also Nothing; the field starts as "", so setting "" on a new item
            ' raises nothing.
            If _CutId Is Nothing OrElse _CutId.Equals(value) = False Then
                _CutId = value
                NotifyPropertyChanged("CutId")
            End If
        End Set
    End Property
    Dim _CutId As String = ""

    <DataMember(EmitDefaultValue:=False)>
    Public Property Guid() As System.Guid
        Get
            Return _Guid
        End Get
        Set(ByVal value As System.Guid)
            ' Guid.Equals compares by value, so assigning an identical Guid raises no
            ' notification.
            If _Guid.Equals(value) = False Then
                _Guid = value
                NotifyPropertyChanged("Guid")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each new instance gets a fresh Guid; the data contract serializer does not run field
    ''' initializers, so a deserialized item takes its Guid from the stream, or Guid.Empty if the
    ''' member was omitted.
    ''' </summary>
    Dim _Guid As System.Guid = System.Guid.NewGuid()


    ''' <summary>
    ''' Has no DataMember attribute, so the data contract leaves the revision out and a deserialized
    ''' item keeps the default of zero.
    ''' </summary>
    Property Revision As Integer
        Get
            Return _Revision
        End Get
        Set(value As Integer)
            If _Revision.Equals(value) = False Then
                _Revision = value
                NotifyPropertyChanged("Revision")
            End If
        End Set
    End Property
    Dim _Revision As Integer

    <DataMember(EmitDefaultValue:=False)>
    Public Property ExternalReference() As String
        Get
            Return _ExternalReference
        End Get
        Set(ByVal value As String)
            If _ExternalReference Is Nothing OrElse _ExternalReference.Equals(value) = False Then
                _ExternalReference = value
                NotifyPropertyChanged("ExternalReference")
            End If
        End Set
    End Property
    Dim _ExternalReference As String

    ''' <summary>
    ''' Builds a reference from at most three upper-cased letters of the item-type abbreviation
    ''' followed by the invariant-culture MediaId: an abbreviation "Song" with MediaId 1234 gives
    ''' "SON1234".
    ''' </summary>
    Public Function GetSuggestedExternalReference() As String
        Dim result As String = ItemTypeDescription(ItemDescriptionTypeEnum.Abbreviation)
        ' VB string comparison treats Nothing as "", so an empty or missing abbreviation skips the
        ' trimming and the result is just the number, e.g. "1234".
        If result > "" Then
            If result.Length > 3 Then result = result.Substring(0, 3)
            result = result.ToUpper
        End If
        result &= ToInvariantString(MediaId)
        Return result
    End Function

    Public Enum ContentTypesEnum As Integer
        AudioFile = 0
        Video = 1
        Live = 2
        Image = 3
        Text = 4
        Html = 5
        CueEvent = 6  'This is used when the item is created by the cue alone eg at shutdown.  
        ExternalItem = 7
        MediaListAll = 10
        MediaListRotate = 11
        MediaListRandom = 12
        ClassicProgram = 100
        ''' <summary>
        ''' An alias with the same value as Video (1), not a separate content type.
        ''' </summary>
        VideoFile = Video
        ''' <summary>
        ''' The stream values are STREAMBASE plus 1 and 2 (4097, 4098), and SplitGroup is
        ''' SPLITGROUPBASE plus 16 (8464).
        ''' </summary>
        AudioStream = &H1001
        VideoStream = &H1002
        SplitGroup = &H2110
        Command = &H8000
    End Enum

    Private Const STREAMBASE As Integer = 4096
    Private Const MEDIALISTBASE As Integer = 8192
    Private Const SPLITGROUPBASE As Integer = 8448
    Public Property ContentType() As ContentTypesEnum
        Get
            Return _ContentType
        End Get
        Set(ByVal value As ContentTypesEnum)
            ' Raises ContentType and EffectiveContentType before calling UpdateTimingFromRelated,
            ' so listeners are told of the change even if the timing update then alters other
            ' values.
            If Not _ContentType.Equals(value) Then
                _ContentType = value
                NotifyPropertyChanged("ContentType")
                NotifyPropertyChanged("EffectiveContentType")
                UpdateTimingFromRelated()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Order 0 places this member before ContentExists (Order 1) and the locations (Order 2), so on
    ''' deserialization the content type is already set when those are read.
    ''' </summary>
    <DataMember(Name:="ContentType", EmitDefaultValue:=False, Order:=0)>
    Private Property ContentTypeSerializer() As ContentTypesEnum?
        Get
            ' AudioFile is 0, so both tests match the same case; returning Nothing for it,
            ' together with EmitDefaultValue False, leaves the member out of the output.
            If _ContentType = 0 OrElse ContentType = ContentTypesEnum.AudioFile Then
                Return Nothing
            Else
                Return _ContentType
            End If
        End Get
        Set(ByVal value As ContentTypesEnum?)
            ' An explicit null in the stream is read back as AudioFile; if the member is missing,
            ' this setter is not called and the AudioFile value from InitValues stays.
            If value.HasValue Then
                ContentType = value.Value
            Else
                ContentType = ContentTypesEnum.AudioFile
            End If
        End Set
    End Property
    Dim _ContentType As ContentTypesEnum = ContentTypesEnum.AudioFile

    ''' <summary>
    ''' For the three media-list types the answer comes from the first related item, recursively, so
    ''' a list whose first entry is a Video reports Video; an empty or missing list reports
    ''' AudioFile.
    ''' </summary>
    ReadOnly Property EffectiveContentType As ContentTypesEnum
        Get
            Select Case _ContentType
                Case ContentTypesEnum.MediaListAll, ContentTypesEnum.MediaListRandom, ContentTypesEnum.MediaListRotate
                    If _RelatedMediaItems IsNot Nothing AndAlso _RelatedMediaItems.Count > 0 Then
                        Return _RelatedMediaItems.First.EffectiveContentType
                    Else
                        Return ContentTypesEnum.AudioFile
                    End If
                Case Else
                    Return _ContentType
            End Select
        End Get
    End Property

    Public Enum ContentExistsEnum
        Unknown = 0
        Yes = 10
        No = -1
        ' The names the playout's code (007) gives these values, and the values only it uses.
        None = Unknown
        DoesNotExist = No
        DiskFile = &H10
        AudioLength = &H20
        NameHasCuts = &H40
    End Enum

    <DataMember(EmitDefaultValue:=False, Order:=1)>
    Public Property ContentExists() As ContentExistsEnum
        Get
            ' A read of Unknown with a non-empty location triggers a file check; for content types
            ' other than Video and Live the check stores Unknown again, so those items repeat it
            ' on every read. This getter also runs when the item is serialized.
            If _ContentExists = ContentExistsEnum.Unknown And _MediaLocation > "" Then
                CheckContentExists()
            End If
            Return _ContentExists
        End Get
        Set(ByVal value As ContentExistsEnum)
            If value <> _ContentExists Then
                _ContentExists = value
                NotifyPropertyChanged("ContentExists")
            End If
        End Set
    End Property
    Dim _ContentExists As ContentExistsEnum = ContentExistsEnum.Unknown

    <DataMember(EmitDefaultValue:=False, Order:=1)>
    Public Property LocalContentExists() As ContentExistsEnum
        Get
            ' CheckContentExists always updates both states, so this read can also raise a
            ' ContentExists notification.
            If _LocalContentExists = ContentExistsEnum.Unknown AndAlso _LocalMediaLocation > "" Then
                CheckContentExists()
            End If
            Return _LocalContentExists
        End Get
        Set(ByVal value As ContentExistsEnum)
            If value <> _LocalContentExists Then
                _LocalContentExists = value
                NotifyPropertyChanged("LocalContentExists")
            End If
        End Set
    End Property
    Dim _LocalContentExists As ContentExistsEnum = ContentExistsEnum.Unknown

    Public Property MediaLocation() As String
        Get
            Return _MediaLocation
        End Get
        Set(ByVal value As String)
            If _MediaLocation Is Nothing OrElse _MediaLocation.Equals(value) = False Then
                _MediaLocation = value
                NotifyPropertyChanged("MediaLocation")
            End If
        End Set
    End Property
    Dim _MediaLocation As String
    ''' <summary>
    ''' Follows the Json.NET ShouldSerialize naming pattern; null, empty or whitespace-only
    ''' locations are left out.
    ''' </summary>
    Public Function ShouldSerializeMediaLocation() As Boolean
        Return Not String.IsNullOrWhiteSpace(_MediaLocation)
    End Function
    ''' <summary>
    ''' This private member carries the location in the data contract instead of the public
    ''' property, so blank values are omitted; its setter writes the field directly and raises no
    ''' notification.
    ''' </summary>
    <DataMember(Name:="MediaLocation", EmitDefaultValue:=False, Order:=2)>
    Private Property MediaLocationSerializer() As String
        Get
            If ShouldSerializeMediaLocation() = False Then Return Nothing
            Return _MediaLocation
        End Get
        Set(ByVal value As String)
            _MediaLocation = value
        End Set
    End Property

    Public Property LocalMediaLocation() As String
        Get
            Return _LocalMediaLocation
        End Get
        Set(ByVal value As String)
            If _LocalMediaLocation Is Nothing OrElse _LocalMediaLocation.Equals(value) = False Then
                _LocalMediaLocation = value
                NotifyPropertyChanged("LocalMediaLocation")
            End If
        End Set
    End Property
    Dim _LocalMediaLocation As String
    Public Function ShouldSerializeLocalMediaLocation() As Boolean
        Return Not String.IsNullOrWhiteSpace(_LocalMediaLocation)
    End Function
    ''' <summary>
    ''' Same pattern as MediaLocationSerializer: whitespace-only values are omitted and a stored
    ''' value is restored without notification.
    ''' </summary>
    <DataMember(Name:="LocalMediaLocation", EmitDefaultValue:=False, Order:=2)>
    Private Property LocalMediaLocationSerializer() As String
        Get
            If ShouldSerializeLocalMediaLocation() = False Then Return Nothing
            Return _LocalMediaLocation
        End Get
        Set(ByVal value As String)
            _LocalMediaLocation = value
        End Set
    End Property

    Public Property OriginalMediaLocation() As String
        Get
            Return _OriginalMediaLocation
        End Get
        Set(ByVal value As String)
            If _OriginalMediaLocation Is Nothing OrElse _OriginalMediaLocation.Equals(value) = False Then
                _OriginalMediaLocation = value
                NotifyPropertyChanged("OriginalMediaLocation")
            End If
        End Set
    End Property
    Public Function ShouldSerializeOriginalMediaLocation() As Boolean
        Return Not String.IsNullOrWhiteSpace(_OriginalMediaLocation)
    End Function
    ''' <summary>
    ''' No Order is given, so the data contract places this member among the unordered ones ahead of
    ''' the ordered members.
    ''' </summary>
    <DataMember(Name:="OriginalMediaLocation", EmitDefaultValue:=False)>
    Private Property OriginalMediaLocationSerializer() As String
        Get
            If ShouldSerializeOriginalMediaLocation() = False Then Return Nothing
            Return _OriginalMediaLocation
        End Get
        Set(ByVal value As String)
            _OriginalMediaLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Only Video and Live content is checked against the file system, and each location is checked
    ''' separately: an empty location gives No, and so does an exception from the file check, so a
    ''' failing path never escapes to the caller.
    ''' </summary>
    Public Sub CheckContentExists()
        Select Case _ContentType
            Case ContentTypesEnum.Video, ContentTypesEnum.Live
                If String.IsNullOrEmpty(_MediaLocation) Then
                    ContentExists = ContentExistsEnum.No
                Else
                    Try
                        ' IIf returns Object, so the chosen enum value is converted back when it
                        ' is assigned; both branches are evaluated before the choice, but they are
                        ' plain constants.
                        ContentExists = IIf(___BRGeneral.CheckFileExists(_MediaLocation), ContentExistsEnum.Yes, ContentExistsEnum.No)
                    Catch ex As Exception
                        ContentExists = ContentExistsEnum.No
                    End Try
                End If
                If String.IsNullOrEmpty(_LocalMediaLocation) Then
                    LocalContentExists = ContentExistsEnum.No
                Else
                    Try
                        LocalContentExists = IIf(___BRGeneral.CheckFileExists(_LocalMediaLocation), ContentExistsEnum.Yes, ContentExistsEnum.No)
                    Catch ex As Exception
                        LocalContentExists = ContentExistsEnum.No
                    End Try
                End If
            ' For every other type the remote state is set back to Unknown and the local state to
            ' No, whatever the locations hold.
            Case Else
                ContentExists = ContentExistsEnum.Unknown
                LocalContentExists = ContentExistsEnum.No
        End Select
    End Sub

    <DataMember(EmitDefaultValue:=False, Name:="Type")>
    Public Property ItemType As MediaItemTypes
        Get
            Return _ItemType
        End Get
        Set(ByVal value As MediaItemTypes)
            ' Raises four dependent property names as well, so bindings on the item-type
            ' capability flags refresh together.
            If value <> _ItemType Then
                _ItemType = value
                NotifyPropertyChanged("ItemType")
                NotifyPropertyChanged("IsItemTypeSchedulable")
                NotifyPropertyChanged("IsItemTypeCategorisable")
                NotifyPropertyChanged("ItemTypeHasExtendedAttributes")
                NotifyPropertyChanged("ItemTypeHasTagAttributes")
            End If
        End Set
    End Property
    Dim _ItemType As MediaItemTypes = MediaItemTypes.BasicMediaItem

    ''' <summary>
    ''' Default indexed property, so item(descriptionType) returns the type name in the requested
    ''' form; the setter parses a name and ignores a result of 0, leaving ItemType unchanged for
    ''' unrecognised text.
    ''' </summary>
    Default Public Property ItemTypeDescription(descriptionType As ItemDescriptionTypeEnum) As String
        Get
            Return MediaEngCoreShared.GetItemTypeName(_ItemType, descriptionType)
        End Get
        Set(value As String)
            Dim intValue As MyriadItemTypes = MediaEngCoreShared.ParseItemType(value)
            If intValue <> 0 Then
                ItemType = CType(intValue, MediaItemTypes)
            End If
        End Set
    End Property
    Private WithEvents _ItemAttributes As ObservableCollection(Of ItemAttribute)
    Public Property ItemAttributes As ObservableCollection(Of ItemAttribute)
        Get
            ' The getter creates an empty collection on first access, so the attribute query
            ' methods below never see Nothing.
            If _ItemAttributes Is Nothing Then _ItemAttributes = New ObservableCollection(Of ItemAttribute)
            Return _ItemAttributes
        End Get
        Set(value As ObservableCollection(Of ItemAttribute))
            ' ObservableCollection uses reference equality here, so assigning the same instance
            ' raises nothing, while an equal but different collection replaces the current one.
            If _ItemAttributes Is Nothing OrElse _ItemAttributes.Equals(value) = False Then
                _ItemAttributes = value
                NotifyPropertyChanged("ItemAttributes")
            End If
        End Set
    End Property
    <DataMember(Name:="Attributes", EmitDefaultValue:=False)>
    Private Property ItemAttributesSerializer As ObservableCollection(Of ItemAttribute)
        Get
            ' An empty collection is returned as Nothing, so it is left out of the output; a
            ' deserialized item with no attributes ends up with a null field, which the public
            ' getter then replaces with an empty collection.
            If _ItemAttributes Is Nothing OrElse _ItemAttributes.Count = 0 Then
                Return Nothing
            Else
                Return _ItemAttributes
            End If
        End Get
        Set(value As ObservableCollection(Of ItemAttribute))
            _ItemAttributes = value
        End Set
    End Property


    ''' <summary>
    ''' Takes the first match in collection order, not the lowest AttributeIndex, and returns 0 when
    ''' the station has no attribute of that type.
    ''' </summary>
    Public Function GetFirstAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum) As Integer
        Return ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType).Select(Function(a) a.AttributeNumber).FirstOrDefault
    End Function

    Public Function GetAttributes(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum) As List(Of Integer)
        ' Unlike GetFirstAttribute, sorts by AttributeIndex, so numbers stored at indexes 2 then 1
        ' come back index 1 first; returns an empty list when nothing matches.
        Return ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType).OrderBy(Function(a) a.AttributeIndex).Select(Function(a) a.AttributeNumber).ToList
    End Function

    Public Function HasAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Boolean
        Return ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType AndAlso a.AttributeNumber = attributeNumber).Any
    End Function

    ''' <summary>
    ''' Returns Nothing when no attribute matches, which a caller can tell apart from a level of
    ''' zero.
    ''' </summary>
    Public Function GetAttributeLevel(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Integer?
        Dim matchedAttribute As ItemAttribute = ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType AndAlso a.AttributeNumber = attributeNumber).FirstOrDefault
        If matchedAttribute Is Nothing Then Return Nothing
        Return matchedAttribute.AttributeLevel
    End Function

    Public Function HasAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumbers As List(Of Integer)) As Boolean
        ' A Nothing list gives False, and so does an empty list, since no number can be contained
        ' in it.
        If attributeNumbers Is Nothing Then Return False
        Return ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType AndAlso attributeNumbers.Contains(a.AttributeNumber)).Any
    End Function

    ''' <summary>
    ''' Updates the number on the first matching attribute in collection order, otherwise appends a
    ''' new attribute, passing 1 alongside station, type and number; other attributes of the same
    ''' type are left untouched.
    ''' </summary>
    Public Sub SetFirstAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer)
        Dim existingAttribute As ItemAttribute = ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType).FirstOrDefault
        If existingAttribute Is Nothing Then
            Dim newAttribute As New ItemAttribute(stationId, attributeType, 1, attributeNumber)
            ItemAttributes.Add(newAttribute)
        Else
            existingAttribute.AttributeNumber = attributeNumber
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no attribute at that index, so a stored number of 0 cannot be told
    ''' apart from a missing one.
    ''' </summary>
    Public Function GetAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeIndex As Integer) As Integer
        Return ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType AndAlso a.AttributeIndex = attributeIndex).Select(Function(a) a.AttributeNumber).FirstOrDefault
    End Function

    Dim _IngestCategoryName As String

    Private WithEvents _ItemScheduling As Dictionary(Of Integer, MediaItemScheduling)

    Dim _IsSweeper As Boolean

    Dim _OutCue As String

    Dim _StartDateTime As Nullable(Of DateTime)

    Dim _EndDateTime As Nullable(Of DateTime)

    Dim _DeleteDateTime As Nullable(Of DateTime)

    Dim _CreatedDateTime As Nullable(Of DateTime)

    Dim _LastModifiedDateTime As Nullable(Of DateTime)

    ''' <summary>
    ''' Shared and mutable: changing these affects the colours that InitValues gives to items
    ''' created or deserialized afterwards, not existing ones.
    ''' </summary>
    Public Shared DefaultBackColor As Color = Brushes.AliceBlue.Color
    Public Shared DefaultTextColor As Color = Brushes.DarkBlue.Color

    Public Sub New()
        InitValues()
    End Sub

    ''' <summary>
    ''' Assigns through the setters, so the change checks and notifications run; TotalLength starts
    ''' at minus one second, which OnDeserializedMethod clamps to zero when it builds a missing
    ''' MediaLength.
    ''' </summary>
    Private Sub InitValues()
        ContentType = ContentTypesEnum.AudioFile
        ItemType = MediaItemTypes.BasicMediaItem
        BackColor = DefaultBackColor
        TextColor = DefaultTextColor
        TotalLength = TimeSpan.FromSeconds(-1)
    End Sub


    Public Sub New(mediaId As Integer)
        Me.New()
        Me.MediaId = mediaId
    End Sub

    ''' <summary>
    ''' Sets the fields directly, without notifications, after the chained constructor has already
    ''' set MediaId; the media end and the extro start both equal the total length, so for 3:30 both
    ''' sit at 3:30 and the extro starts at the end.
    ''' </summary>
    Public Sub New(mediaId As Integer, itemTitle As String, totalLength As TimeSpan)
        Me.New(mediaId)
        _MediaId = mediaId
        _ItemTitle = itemTitle
        _TotalLength = totalLength
        _MediaLength.End = totalLength
        _Extro.Start = totalLength
    End Sub

    ''' <summary>
    ''' Artists are added in array order, each with 0 as the first argument; a Nothing array adds
    ''' none.
    ''' </summary>
    Public Sub New(mediaId As Integer, itemTitle As String, artists As String(), totalLength As TimeSpan)
        Me.New(mediaId, itemTitle, totalLength)
        If artists IsNot Nothing Then
            For Each artist As String In artists
                AddArtist(0, artist)
            Next
        End If
    End Sub

    Dim _ItemTitleId As Integer
    Dim _ItemTitle As String
    Dim _AlbumId As Integer
    Dim _AlbumTitle As String


    Private WithEvents _Artists As ObservableCollection(Of ArtistInfo)

    Dim _ForceItemSubTitle As String

    ''' <summary>
    ''' The data contract serializer skips constructors and field initializers, so InitValues
    ''' restores the defaults here; the four timing fields are then cleared so that
    ''' OnDeserializedMethod can tell which ones the stream supplied.
    ''' </summary>
    <OnDeserializing>
    Private Sub OnDeserializingMethod(context As StreamingContext)
        _DeserializingInProgress = True
        InitValues()
        _MediaLength = Nothing
        _Extro = Nothing
        _Intro = Nothing
        _Hook = Nothing
    End Sub

    <OnDeserialized()> Friend Sub OnDeserializedMethod(context As StreamingContext)
        _DeserializingInProgress = False
        ' MediaLength must be built before Extro, which starts and ends at _MediaLength.End; with
        ' a total length of 180 seconds the media spans 0 to 180 and the extro 180 to 180, and the
        ' default of minus one second becomes zero.
        If _MediaLength Is Nothing Then MediaLength = New MediaTiming(TimeSpan.Zero, Max(_TotalLength, TimeSpan.Zero))
        If _Extro Is Nothing Then Extro = New MediaTiming(_MediaLength.End, _MediaLength.End)
        If _Intro Is Nothing Then Intro = New MediaTiming
        If _Hook Is Nothing Then Hook = New MediaTiming
        If _Loops Is Nothing Then Loops = New ObservableCollection(Of MediaLoopTiming)
        ' Tests the CustomFields property, not the _CustomFields field, unlike the other checks
        ' here.
        If CustomFields Is Nothing Then CustomFields = New ObservableDictionary(Of Integer, String)
        If _Copyright Is Nothing Then Copyright = New MediaCopyright
        UpdateTimingFromRelated()
        CheckTimings()
    End Sub

    ''' <summary>
    ''' The title/description of the item - defaults to the itemTitle.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _ItemDescription As String

    Dim _DisplayAs As String

    Dim _DisplayBy As String

    ''' <summary>
    ''' The total length of the item, including extro.
    ''' </summary>
    ''' <remarks></remarks>
    Private _TotalLength As TimeSpan = TimeSpan.FromSeconds(-1)
#Region "Item Timings"

    Private WithEvents _MediaLength As MediaTiming = New MediaTiming()

    Private WithEvents _Extro As MediaTiming = New MediaTiming()

    ''' <summary>
    ''' The offset of the extro, relative to the end of the media.  This could be minus 5 seconds, forcing the extro to start 5 seconds before the end.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _ExtroOffset As TimeSpan

    Private WithEvents _Intro As MediaTiming = New MediaTiming()

    Private WithEvents _Hook As MediaTiming = New MediaTiming()

#End Region

#Region "Notes"
    Dim _TimeStretchOption As Integer

    ''' <summary>
    ''' Status bits used in the item display.  There may be some skip information, for instance.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _ItemStatus As ItemStatusFlags

    ''' <summary>
    ''' A short note to describe the item status, used when the mouse hovers over the item.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _ItemStatusReference As String

    Dim _HasNotes As Boolean

    Private WithEvents _Notes As ObservableCollection(Of MediaNote) = New ObservableCollection(Of MediaNote)()

#End Region

#Region "Audio Data"

    ''' <summary>
    ''' This property is used to flag the audio as "known invalid", so that it isn't read next time.  This provents lock-ups on badly corrupted files.
    ''' </summary>
    <JsonIgnore()>
    Public AudioDataIsKnownInvalid As Boolean = False

    Dim _AudioFormat As AudioFormat 'used to populate the audio graph on the ecard for this item



#End Region

#Region "Loops and List Items"

    Private WithEvents _Loops As ObservableCollection(Of MediaLoopTiming)

#End Region

#Region "Custom Colours"

    Dim _UseCustomColors As Boolean

    Dim _TextColor As Color = DefaultTextColor

    Dim _BackColor As Color = DefaultBackColor

#End Region

#Region "Loops and List Items"

    Dim _CommandText As String

    ''' <summary>
    ''' Read by EffectiveContentType, which takes its answer from the first related item for
    ''' media-list content types.
    ''' </summary>
    Private WithEvents _RelatedMediaItems As MediaItems

    Dim _SelectedRelatedMediaItemIndex As Integer

    Dim _NowPlayingItems As List(Of MediaNowPlayingItem)

    Dim _BoundItemMediaId As Integer

    ''' <summary>
    ''' When the item is bound to it's parent, what is the option if the parent is deleted?
    ''' </summary>
    ''' <remarks></remarks>
    Dim _BoundItemPosition As BoundItemPositionEnum = BoundItemPositionEnum.None

#End Region

#Region "Copyright and record keeping"

    ''' <summary>
    ''' The copyright information associated with this item.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _Copyright As MediaCopyright = New MediaCopyright()

#End Region

#Region "Image locations"

    ''' <summary>
    ''' When a new item is created, this stores the name of files that are to be stored as image locations.  The files
    ''' get copied to a media folder after the ID of the new item becomes known.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _ImageLocations As ObservableCollection(Of MediaImage)

    'solves the issue where an item is saved that has a local copy of the file saved and the remote copy not ready after we are
    'copying the image to the DirectoryBusy folder
    Dim _TemporaryImageFiles As List(Of String)

#End Region

    Dim _FirstReleaseYear As Nullable(Of Int16)

#Region "User Defined Fields"

    Private WithEvents _CustomFields As ObservableDictionary(Of Integer, String) = New ObservableDictionary(Of Integer, String)()

#End Region

    ''' <summary>
    ''' Combines eleven AdditionalInfoEnum flags with Or; masking a value against it with And keeps
    ''' only these bits.
    ''' </summary>
    Public Const ALLOWED_LEGACY_ADDITIONAL_INFOS As AdditionalInfoEnum = AdditionalInfoEnum.HasNotes Or AdditionalInfoEnum.FullNotes Or AdditionalInfoEnum.FirstImage Or AdditionalInfoEnum.AllImages Or AdditionalInfoEnum.Copyright Or AdditionalInfoEnum.CustomFields Or AdditionalInfoEnum.FullAttributes Or AdditionalInfoEnum.FirstReleaseYear Or AdditionalInfoEnum.Album Or AdditionalInfoEnum.AllDates Or AdditionalInfoEnum.ItemScheduling

    Dim _InformationLevel As AdditionalInfoEnum

    Dim _SavedInDatabase As Boolean
    ''' <summary>
    ''' Set to "" by its initializer only on construction, because the data contract serializer
    ''' skips field initializers.
    ''' </summary>
    Private _TemporaryReference As String = "" 'storage for a reference that is to be transmitted but not saved to the database.

    Dim _Markers As New ObservableCollection(Of MediaItemMark)

End Class
