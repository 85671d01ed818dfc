Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' One row of a station log (the Log table): its place in the log, type, status, playout state,
''' the media it plays and the trims, offsets and volume points applied to that media.
''' </summary>
Public Class LogItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Enums and classes"
    ''' <summary>
    ''' Which extra details a read fills in. Values are bits so they can be combined.
    ''' </summary>
    <Flags>
    Public Enum AdditionalInfoEnum
        None = 0
        MediaItem = 1 << 0
        HasNotes = 1 << 1
        FullNotes = 1 << 2
        Notes = HasNotes Or FullNotes
        MediaItems = MediaItem Or HasNotes
        Full = MediaItem Or HasNotes Or FullNotes
        All = Full
    End Enum

    ''' <summary>
    ''' How AutoTrim is applied. Fade ends the item at AutoTrim; Stretch plays it at
    ''' AutoTrimPlayRate. StretchMode and AdjustPlayRate name Stretch; TrimNull names None.
    ''' </summary>
    <Flags>
    Public Enum AutoTrimModeEnum
        None = 0
        TrimNull = None
        Fade = 1 << 0
        Stretch = 1 << 1
        StretchMode = Stretch
        AdjustPlayRate = Stretch
        SmxFadePassThrough = 1 << 2
        ''' <summary>Not yet decided: the AutoTrim columns are not written.</summary>
        Unspecified = 1 << 7
    End Enum

    ''' <summary>
    ''' The last edit that changed the item's place or existence in the log (LastMajorEditAction).
    ''' </summary>
    Public Enum LastMajorEditActionEnum
        Other = 0
        Added = 1
        SoftDeleted = 2
        Restored = 3
        ReplaceItem = 4
    End Enum

    ''' <summary>
    ''' Index of the Information/InformationString slot (1 to 6) that holds a value.
    ''' </summary>
    Public Enum InfoKeyEnum
        QAELogMode = 1
        ExtendedFieldInfo1 = 1
        ExtendedFieldInfo2 = 2
    End Enum

    ''' <summary>
    ''' An action taken when the item ends, stored as JSON in the EndTriggers column.
    ''' </summary>
    Public Class EndTrigger
        Public Enum TriggerTypeEnum
            Hardware = 0
        End Enum

        Public Property TriggerType As TriggerTypeEnum = TriggerTypeEnum.Hardware
        Public Property HWLineState As HardwareLineStateEnum
        Public Property HWLineNumber As Integer

        Public Sub New()
        End Sub

        Public Sub New(lineState As HardwareLineStateEnum, lineNumber As Integer)
            HWLineState = lineState
            HWLineNumber = lineNumber
        End Sub
    End Class
#End Region

#Region "Item and type"
    Private _Reference As Integer
    Public Property Reference As Integer
        Get
            Return _Reference
        End Get
        Set(value As Integer)
            If _Reference <> value Then
                _Reference = value
                NotifyPropertyChanged("Reference")
            End If
        End Set
    End Property

    Private _SequenceBase As Integer
    Public Property SequenceBase As Integer
        Get
            Return _SequenceBase
        End Get
        Set(value As Integer)
            If _SequenceBase <> value Then
                _SequenceBase = value
                NotifyPropertyChanged("SequenceBase")
                NotifyPropertyChanged("SequenceBaseDateTimeUtc")
            End If
        End Set
    End Property

    Private _SequenceIndex As Integer
    Public Property SequenceIndex As Integer
        Get
            Return _SequenceIndex
        End Get
        Set(value As Integer)
            If _SequenceIndex <> value Then
                _SequenceIndex = value
                NotifyPropertyChanged("SequenceIndex")
            End If
        End Set
    End Property

    ''' <summary>
    ''' SequenceBase, SequenceIndex and Reference together; setting it sets all three.
    ''' </summary>
    <JsonIgnore>
    Public Property ItemSequence As LogItemSequence
        Get
            Return New LogItemSequence(SequenceBase, SequenceIndex, Reference)
        End Get
        Set(value As LogItemSequence)
            SequenceBase = value.SequenceBase
            SequenceIndex = value.SequenceIndex
            Reference = value.Reference
        End Set
    End Property

    ''' <summary>
    ''' The UTC hour the item's SequenceBase names (Date.MinValue for a base of 0).
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property SequenceBaseDateTimeUtc As Date
        Get
            Return LogItemSequence.GetUtcDateTimeFromSequenceBase(SequenceBase)
        End Get
    End Property

    Private _ItemType As MyriadItemTypes
    Public Property ItemType As MyriadItemTypes
        Get
            Return _ItemType
        End Get
        Set(value As MyriadItemTypes)
            If _ItemType <> value Then
                _ItemType = value
                NotifyPropertyChanged("ItemType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Music item with no media (or MediaId 0) counts as a Backsell.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EffectiveItemType As MyriadItemTypes
        Get
            If ItemType = MyriadItemTypes.Music AndAlso MediaId = 0 AndAlso (MediaItem Is Nothing OrElse MediaItem.MediaId = 0) Then Return MyriadItemTypes.Backsell
            Return ItemType
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ItemTypeDescriptionMedium As String
        Get
            Return MediaEngCoreShared.GetItemTypeName(ItemType, ItemDescriptionTypeEnum.Normal)
        End Get
    End Property

    Public Property ItemNumber As Integer
#End Region

#Region "Status"
    Private _ItemStatus As LogItemStatusEnum
    Public Property ItemStatus As LogItemStatusEnum
        Get
            Return _ItemStatus
        End Get
        Set(value As LogItemStatusEnum)
            If _ItemStatus <> value Then
                _ItemStatus = value
                NotifyPropertyChanged("ItemStatus")
            End If
        End Set
    End Property

    Private _ItemFlags As LogItemFlagsEnum
    Public Property ItemFlags As LogItemFlagsEnum
        Get
            Return _ItemFlags
        End Get
        Set(value As LogItemFlagsEnum)
            If _ItemFlags <> value Then
                Dim wasDroppable = IsDroppable, wasTrimmable = IsTrimmable
                _ItemFlags = value
                NotifyPropertyChanged("ItemFlags")
                If wasDroppable <> IsDroppable Then NotifyPropertyChanged("IsDroppable")
                If wasTrimmable <> IsTrimmable Then NotifyPropertyChanged("IsTrimmable")
            End If
        End Set
    End Property

    ''' <summary>
    ''' False when the NotDroppable flag is set.
    ''' </summary>
    <JsonIgnore>
    Public Property IsDroppable As Boolean
        Get
            Return (_ItemFlags And LogItemFlagsEnum.NotDroppable) = 0
        End Get
        Set(value As Boolean)
            ItemFlags = If(value, _ItemFlags And Not LogItemFlagsEnum.NotDroppable, _ItemFlags Or LogItemFlagsEnum.NotDroppable)
        End Set
    End Property

    ''' <summary>
    ''' False when the NotTrimmable flag is set.
    ''' </summary>
    <JsonIgnore>
    Public Property IsTrimmable As Boolean
        Get
            Return (_ItemFlags And LogItemFlagsEnum.NotTrimmable) = 0
        End Get
        Set(value As Boolean)
            ItemFlags = If(value, _ItemFlags And Not LogItemFlagsEnum.NotTrimmable, _ItemFlags Or LogItemFlagsEnum.NotTrimmable)
        End Set
    End Property

    Private _FailureCode As LogItemFailureCodeFlags
    Public Property FailureCode As LogItemFailureCodeFlags
        Get
            Return _FailureCode
        End Get
        Set(value As LogItemFailureCodeFlags)
            If _FailureCode <> value Then
                _FailureCode = value
                NotifyPropertyChanged("FailureCode")
            End If
        End Set
    End Property

    Public Property CreatedDateTime As Date
    Public Property LastModifiedDateTime As Date
    Public Property LastEditLocationId As Integer?
    Public Property LastMajorEditAction As LastMajorEditActionEnum?

    ''' <summary>
    ''' Set by an edit that has not been written to the database yet.
    ''' </summary>
    <JsonIgnore>
    Public Property SaveNeeded As Boolean

    ''' <summary>
    ''' A lightweight item read for display only (the display field list), not for playout.
    ''' </summary>
    <JsonIgnore>
    Public Property IsDisplayItemOnly As Boolean

    ''' <summary>
    ''' The AdditionalInfoEnum details this item was read with.
    ''' </summary>
    <JsonIgnore>
    Public Property InformationLevel As AdditionalInfoEnum
#End Region

#Region "Reference (external systems)"
    Private _ItemReference As String
    Public Property ItemReference As String
        Get
            Return _ItemReference
        End Get
        Set(value As String)
            If _ItemReference <> value OrElse (_ItemReference Is Nothing) <> (value Is Nothing) Then
                _ItemReference = value
                NotifyPropertyChanged("ItemReference")
            End If
        End Set
    End Property

    Private _ReferenceDateTimeUtc As Date
    Public Property ReferenceDateTimeUtc As Date
        Get
            Return _ReferenceDateTimeUtc
        End Get
        Set(value As Date)
            If _ReferenceDateTimeUtc <> value Then
                _ReferenceDateTimeUtc = value
                NotifyPropertyChanged("ReferenceDateTimeUtc")
            End If
        End Set
    End Property

    Public Property ReferenceLength As TimeSpan
    Public Property ExtSchedulerReference As String = ""
    ''' <summary>A reference the item had in a legacy (v4) log, if imported from one.</summary>
    Public Property LegacyReference As String
#End Region

#Region "Playout"
    Private _PlayingState As LogItemPlayingStateEnum
    Public Property PlayingState As LogItemPlayingStateEnum
        Get
            Return _PlayingState
        End Get
        Set(value As LogItemPlayingStateEnum)
            If _PlayingState <> value Then
                _PlayingState = value
                NotifyPropertyChanged("PlayingState")
            End If
        End Set
    End Property

    Public Property PlayingLocation As Integer
    Public Property PlayedLocation As Integer

    Private _PlayedDateTime As Date
    ''' <summary>
    ''' Local time the item played; setting a date later than Date.MinValue marks it played.
    ''' </summary>
    Public Property PlayedDateTime As Date
        Get
            Return _PlayedDateTime
        End Get
        Set(value As Date)
            _PlayedDateTime = value
            HasPlayed = value > Date.MinValue
        End Set
    End Property

    Public Property PlayedLength As TimeSpan

    Private _HasPlayed As Boolean
    <JsonIgnore>
    Public Property HasPlayed As Boolean
        Get
            Return _HasPlayed
        End Get
        Set(value As Boolean)
            If _HasPlayed <> value Then
                _HasPlayed = value
                NotifyPropertyChanged("HasPlayed")
            End If
        End Set
    End Property

    Private _EstimatedStartDateTimeUtc As Date
    Public Property EstimatedStartDateTimeUtc As Date
        Get
            Return _EstimatedStartDateTimeUtc
        End Get
        Set(value As Date)
            If _EstimatedStartDateTimeUtc <> value Then
                _EstimatedStartDateTimeUtc = value
                NotifyPropertyChanged("EstimatedStartDateTimeUtc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The estimated start plus the effective main length.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EstimatedEndUtc As Date
        Get
            Return EstimatedStartDateTimeUtc + EffectiveMainLength
        End Get
    End Property

    Private _ActualLength As TimeSpan
    ''' <summary>
    ''' The length of an item with no media of its own (breaks, events), as the log holds it.
    ''' </summary>
    Public Property ActualLength As TimeSpan
        Get
            Return _ActualLength
        End Get
        Set(value As TimeSpan)
            If _ActualLength <> value Then
                _ActualLength = value
                NotifyPropertyChanged("ActualLength")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Where the item starts relative to the start of the item before it in a segue; Nothing
    ''' when no offset is set.
    ''' </summary>
    Public Property StartOffset As TimeSpan?

    ''' <summary>
    ''' Shift of the media's extro point for this log entry (zero keeps the marked extro).
    ''' </summary>
    Public Property ExtroOffset As TimeSpan

    Private _ChainType As LogItemChainTypeEnum = LogItemChainTypeEnum.Auto
    Public Property ChainType As LogItemChainTypeEnum
        Get
            Return _ChainType
        End Get
        Set(value As LogItemChainTypeEnum)
            If _ChainType <> value Then
                _ChainType = value
                NotifyPropertyChanged("ChainType")
            End If
        End Set
    End Property

    Private _ParentSectionHourMode As DbCoreShared.QaeModeEnum
    ''' <summary>
    ''' The playout mode of the hour the item is in, from that hour's start item.
    ''' </summary>
    <JsonIgnore>
    Public Property ParentSectionHourMode As DbCoreShared.QaeModeEnum
        Get
            Return _ParentSectionHourMode
        End Get
        Set(value As DbCoreShared.QaeModeEnum)
            If _ParentSectionHourMode <> value Then
                _ParentSectionHourMode = value
                NotifyPropertyChanged("ParentSectionHourMode")
            End If
        End Set
    End Property

    Public Property EndTriggers As List(Of EndTrigger)
#End Region

#Region "Information fields"
    ''' <summary>
    ''' The six Information columns, indexed 1 to 6 (index 0 is unused).
    ''' </summary>
    Public Property Information As Single() = New Single(6) {}

    ''' <summary>
    ''' The six InformationString columns, indexed 1 to 6 (index 0 is unused).
    ''' </summary>
    Public Property InformationString As String() = {"", "", "", "", "", "", ""}

    Public Property SchedulerSettings As LogItemSchedulerSettings

    Public Property RejectedItems As List(Of Schedule.RejectedItem)

    Public Sub AddRejectedItem(item As Schedule.RejectedItem)
        If RejectedItems Is Nothing Then RejectedItems = New List(Of Schedule.RejectedItem)
        RejectedItems.Add(item)
    End Sub

    ''' <summary>
    ''' Sets the first scheduled attribute of the type, replacing any of that type.
    ''' </summary>
    Public Sub SetFirstScheduledAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer)
        If SchedulerSettings Is Nothing Then SchedulerSettings = New LogItemSchedulerSettings
        SchedulerSettings.RemoveAllScheduledAttributesByType(stationId, attributeType)
        SchedulerSettings.ItemAttributes.Add(New ItemAttribute(stationId, attributeType, 1, attributeNumber))
    End Sub
#End Region

#Region "Media"
    Private _ItemTitle As String
    Public Property ItemTitle As String
        Get
            Return _ItemTitle
        End Get
        Set(value As String)
            If _ItemTitle <> value OrElse (_ItemTitle Is Nothing) <> (value Is Nothing) Then
                _ItemTitle = value
                NotifyPropertyChanged("ItemTitle")
            End If
        End Set
    End Property

    Public Property ItemTitleId As Integer

    Private _ForceItemSubTitle As String
    ''' <summary>
    ''' A subtitle shown instead of the one made from the artists, when set.
    ''' </summary>
    Public Property ForceItemSubTitle As String
        Get
            Return _ForceItemSubTitle
        End Get
        Set(value As String)
            _ForceItemSubTitle = value
            NotifyPropertyChanged("ItemSubTitle")
        End Set
    End Property

    ''' <summary>
    ''' ForceItemSubTitle when it is not empty, else the named artists joined as "A, B".
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property ItemSubTitle As String
        Get
            If _ForceItemSubTitle > "" Then Return _ForceItemSubTitle
            Return String.Join(", ", (From a In Artists Where a.ArtistName > "" Select a.ArtistName).ToArray)
        End Get
    End Property

    Public Property Artists As New ObservableCollection(Of ArtistInfo)

    Public Sub AddArtist(newArtist As ArtistInfo)
        If newArtist Is Nothing Then Return
        Artists.Add(newArtist)
        NotifyPropertyChanged("ItemSubTitle")
    End Sub

    Public Sub AddArtist(id As Integer, name As String)
        AddArtist(New ArtistInfo(id, name))
    End Sub

    Private _MediaId As Integer
    Public Property MediaId As Integer
        Get
            Return _MediaId
        End Get
        Set(value As Integer)
            If _MediaId <> value Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")
            End If
        End Set
    End Property

    Public Property MediaExternalReference As String = ""

    Public Property MediaItem As MediaItem

    ''' <summary>
    ''' The items of an AutoHook, filled by PopulateAutoHookLogItem.
    ''' </summary>
    Public Property MediaList As MediaList

    Public Property Notes As ObservableCollection(Of ItemNote)

    <JsonIgnore>
    Public Property HasNotes As Boolean

    ''' <summary>
    ''' "Title - Artist", or the title alone, for messages.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property SimpleSummary As String
        Get
            If String.IsNullOrWhiteSpace(ItemSubTitle) Then Return If(ItemTitle, "")
            Return $"{ItemTitle} - {ItemSubTitle}"
        End Get
    End Property
#End Region

#Region "Trims and timing"
    Public Property VolumePoints As New List(Of MediaVolumePoint)

    ''' <summary>
    ''' Replaces the volume points with those in the JSON text (as GetVolumePointsAsString
    ''' writes it); empty or unreadable text clears them.
    ''' </summary>
    Public Sub SetVolumePoints(volumePointsJson As String)
        VolumePoints.Clear()
        If String.IsNullOrWhiteSpace(volumePointsJson) Then Return
        Try
            Dim points = JsonConvert.DeserializeObject(Of List(Of MediaVolumePoint))(volumePointsJson)
            If points IsNot Nothing Then VolumePoints.AddRange(points)
        Catch ex As Exception
            ___BRDebug.Append($"Volume points of log item {Reference} could not be read: {ex.Message}", DebugMode.Normal, DebugIndent.None)
        End Try
    End Sub

    Public Function GetVolumePointsAsString() As String
        If VolumePoints Is Nothing OrElse VolumePoints.Count = 0 Then Return ""
        Return JsonConvert.SerializeObject(VolumePoints)
    End Function

    Private _AutoTrimMode As AutoTrimModeEnum
    Public Property AutoTrimMode As AutoTrimModeEnum
        Get
            Return _AutoTrimMode
        End Get
        Set(value As AutoTrimModeEnum)
            If _AutoTrimMode <> value Then
                _AutoTrimMode = value
                NotifyPropertyChanged("AutoTrimMode")
            End If
        End Set
    End Property

    Private _AutoTrim As TimeSpan
    ''' <summary>
    ''' With Fade, the absolute media position the item fades out at.
    ''' </summary>
    Public Property AutoTrim As TimeSpan
        Get
            Return _AutoTrim
        End Get
        Set(value As TimeSpan)
            If _AutoTrim <> value Then
                _AutoTrim = value
                NotifyPropertyChanged("AutoTrim")
            End If
        End Set
    End Property

    Private _AutoTrimPlayRate As Double = 1
    ''' <summary>
    ''' With Stretch, the play rate (1 and 0 both mean unchanged).
    ''' </summary>
    Public Property AutoTrimPlayRate As Double
        Get
            Return _AutoTrimPlayRate
        End Get
        Set(value As Double)
            If _AutoTrimPlayRate <> value Then
                _AutoTrimPlayRate = value
                NotifyPropertyChanged("AutoTrimPlayRate")
            End If
        End Set
    End Property

    <JsonIgnore>
    Public ReadOnly Property HasAutoTrimFade As Boolean
        Get
            Return (AutoTrimMode And AutoTrimModeEnum.Fade) = AutoTrimModeEnum.Fade
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property HasAutoTrimStretch As Boolean
        Get
            Return (AutoTrimMode And AutoTrimModeEnum.Stretch) = AutoTrimModeEnum.Stretch
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property HasAutoTrimPlayRate As Boolean
        Get
            Return AutoTrimPlayRate <> 0.0 AndAlso AutoTrimPlayRate <> 1.0
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property HasAutoTrim As Boolean
        Get
            Return HasAutoTrimFade OrElse (HasAutoTrimStretch AndAlso HasAutoTrimPlayRate)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property HasExtroOffset As Boolean
        Get
            Return ExtroOffset <> TimeSpan.Zero
        End Get
    End Property

    ''' <summary>
    ''' The item fades out: by a Fade trim or because its media ending is a fade.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property HasFadeOut As Boolean
        Get
            If HasAutoTrimFade Then Return True
            If MediaItem Is Nothing Then Return False
            Return MediaItem.Ending = MediaItem.MediaEndingEnum.Fades OrElse MediaItem.Ending = MediaItem.MediaEndingEnum.SlowFade
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property HasLength As Boolean
        Get
            If MediaItem IsNot Nothing Then Return MediaItem.HasLength
            Return ActualLength > TimeSpan.Zero
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property EffectiveAbsoluteMediaStart As TimeSpan
        Get
            If MediaItem Is Nothing Then Return TimeSpan.Zero
            Return MediaItem.MediaLength.Start
        End Get
    End Property

    ''' <summary>
    ''' Where the audio stops: the Fade trim point when one is set (within the media), else the
    ''' media end.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EffectiveAbsoluteMediaEnd As TimeSpan
        Get
            If MediaItem Is Nothing Then Return TimeSpan.Zero
            If HasAutoTrimFade Then Return ToRange(AutoTrim, MediaItem.MediaLength.Start, MediaItem.MediaLength.End)
            Return MediaItem.MediaLength.End
        End Get
    End Property

    ''' <summary>
    ''' The extro point, relative to the start of the media file: the Fade trim point when set,
    ''' else the marked extro moved by ExtroOffset (kept within the media).
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EffectiveAbsoluteExtro As TimeSpan
        Get
            If HasAutoTrimFade Then Return AutoTrim
            Return NonTrimmedAbsoluteExtro()
        End Get
    End Property

    Private Function NonTrimmedAbsoluteExtro() As TimeSpan
        If MediaItem Is Nothing Then Return TimeSpan.Zero
        If ExtroOffset <> TimeSpan.Zero Then
            Return ToRange(MediaItem.Extro.Start + ExtroOffset, MediaItem.MediaLength.Start, MediaItem.MediaLength.End)
        End If
        Return MediaItem.Extro.Start
    End Function

    ''' <summary>
    ''' Time from the media start to the effective extro, divided by the play rate of a Stretch
    ''' trim when includePlayRate is set. An item with no media gives its ActualLength.
    ''' </summary>
    Public Function GetEffectiveMainLength(includePlayRate As Boolean) As TimeSpan
        If MediaItem Is Nothing Then Return ActualLength
        Dim result = EffectiveAbsoluteExtro - MediaItem.MediaLength.Start
        If includePlayRate AndAlso HasAutoTrimStretch AndAlso HasAutoTrimPlayRate Then
            result = TimeSpan.FromSeconds(result.TotalSeconds / AutoTrimPlayRate)
        End If
        Return result
    End Function

    <JsonIgnore>
    Public ReadOnly Property EffectiveMainLength As TimeSpan
        Get
            Return GetEffectiveMainLength(True)
        End Get
    End Property

    ''' <summary>
    ''' The effective extro relative to the media start, at normal speed.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EffectiveExtro As TimeSpan
        Get
            Return GetEffectiveMainLength(False)
        End Get
    End Property

    ''' <summary>
    ''' The main length before any AutoTrim: to the marked extro moved by ExtroOffset.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property OriginalEffectiveMainLength As TimeSpan
        Get
            If MediaItem Is Nothing Then Return ActualLength
            Return NonTrimmedAbsoluteExtro() - MediaItem.MediaLength.Start
        End Get
    End Property

    ''' <summary>
    ''' The media's own marked extro relative to the media start, ignoring ExtroOffset and trims.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property OriginalRelativeExtro As TimeSpan
        Get
            If MediaItem Is Nothing Then Return ActualLength
            Return MediaItem.Extro.Start - MediaItem.MediaLength.Start
        End Get
    End Property

    ''' <summary>
    ''' From the effective extro to where the audio stops.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property ExtroLength As TimeSpan
        Get
            If MediaItem Is Nothing Then Return TimeSpan.Zero
            Return Max(EffectiveAbsoluteMediaEnd - EffectiveAbsoluteExtro, TimeSpan.Zero)
        End Get
    End Property

    ''' <summary>
    ''' From the media start to where the audio stops (ActualLength for items with no media).
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property TotalLength As TimeSpan
        Get
            If MediaItem Is Nothing Then Return ActualLength
            Return EffectiveAbsoluteMediaEnd - EffectiveAbsoluteMediaStart
        End Get
    End Property
#End Region

#Region "Copies and serialisation"
    ''' <summary>
    ''' A separate copy of the item by a JSON round trip, with its media item copied the same way.
    ''' Fields that are not serialised (flags of the read, SaveNeeded) are copied too.
    ''' </summary>
    Public Function DeepCopy() As LogItem
        Dim result = JsonConvert.DeserializeObject(Of LogItem)(JsonConvert.SerializeObject(Me))
        result.MediaItem = MediaItem?.DeepCopy
        result.HasPlayed = HasPlayed
        result.HasNotes = HasNotes
        result.SaveNeeded = SaveNeeded
        result.IsDisplayItemOnly = IsDisplayItemOnly
        result.InformationLevel = InformationLevel
        result.ParentSectionHourMode = ParentSectionHourMode
        Return result
    End Function

    ''' <summary>
    ''' A copy for editing timings: its own volume points and end triggers, the same media item.
    ''' </summary>
    Public Shared Function CloneForSimpleEdit(item As LogItem) As LogItem
        If item Is Nothing Then Return Nothing
        Dim result = DirectCast(item.MemberwiseClone, LogItem)
        result.PropertyChangedEvent = Nothing
        result.VolumePoints = New List(Of MediaVolumePoint)(item.VolumePoints)
        If item.EndTriggers IsNot Nothing Then result.EndTriggers = New List(Of EndTrigger)(item.EndTriggers)
        result.Information = CType(item.Information.Clone, Single())
        result.InformationString = CType(item.InformationString.Clone, String())
        Return result
    End Function

    ''' <summary>
    ''' The item as "key=value" sections separated by spaces, the form legacy (v4) clients read.
    ''' With includeNotes, the first note's text is added.
    ''' </summary>
    Public Function GetLegacySerialisation(includeNotes As Boolean) As String
        Dim result As String = ""
        result = AddStringSection2(result, "HDRef", Reference.ToString, "=", False, " ")
        result = AddStringSection2(result, "HDType", CInt(ItemType).ToString, "=", False, " ")
        result = AddStringSection2(result, "HDStatus", CInt(ItemStatus).ToString, "=", False, " ")
        result = AddStringSection2(result, "HDChain", CInt(ChainType).ToString, "=", False, " ")
        result = AddStringSection2(result, "HDMedia", MediaId.ToString, "=", False, " ")
        result = AddStringSection2(result, "HDTitle", If(ItemTitle, ""), "=", False, " ")
        result = AddStringSection2(result, "HDArtist", ItemSubTitle, "=", False, " ")
        result = AddStringSection2(result, "HDStart", EstimatedStartDateTimeUtc.ToLocalTime.ToString("HH:mm:ss"), "=", False, " ")
        result = AddStringSection2(result, "HDLen", EffectiveMainLength.TotalSeconds.ToString(Globalization.CultureInfo.InvariantCulture), "=", False, " ")
        result = AddStringSection2(result, "HDPlayed", If(HasPlayed, "1", "0"), "=", False, " ")
        If includeNotes AndAlso Notes IsNot Nothing AndAlso Notes.Count > 0 Then
            result = AddStringSection2(result, "HDNote", Notes(0).Notes, "=", False, " ")
        End If
        Return result
    End Function

    Public Overrides Function ToString() As String
        Return $"'{ItemTitle}' ({Reference})"
    End Function
#End Region

End Class
