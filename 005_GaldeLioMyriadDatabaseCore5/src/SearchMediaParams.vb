Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' What MyriadMedia.SearchMediaAsync looks for. In basic mode BasicSearchText is matched against
''' the chosen fields and item types; in advanced mode each field search that is switched on
''' (Search*/Use*) adds its condition. Every change is reported through PropertyChanged.
''' </summary>
Public Class SearchMediaParams
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Whether every required attribute must match, or any one.</summary>
    Public Enum RequiredModeEnum
        ''' <summary>
        ''' RequiresAll is value 0, so it is both this enum's Nothing value and the default that
        ''' RequiredAttributesMode returns while nothing is stored.
        ''' </summary>
        RequiresAll
        RequiresAny
    End Enum

    ''' <summary>Which albums an album search takes: a title, any album, or none.</summary>
    Public Enum AlbumSearchEnum
        ''' <summary>
        ''' Specific is value 0, and AlbumSearchType also names it as its default while unset.
        ''' </summary>
        Specific
        Any
        None
    End Enum

    ''' <summary>Which items a text field search takes: a value, any value, or none.</summary>
    Public Enum FieldSearchTypeEnum
        ''' <summary>
        ''' Specific is value 0, and ExternalReferenceSearchType also names it as its default while
        ''' unset.
        ''' </summary>
        Specific
        Any
        None
    End Enum

    ''' <summary>How a date search compares: between start and end, before start, after start, or no date.</summary>
    Public Enum DateSearchTypeEnum
        ''' <summary>
        ''' Between is value 0, and it is the unset default of every date search type:
        ''' EditedDateType, AddedDateType, StartDateType, EndDateType and DeleteDateType.
        ''' </summary>
        Between
        Before
        After
        None
    End Enum

    Private ReadOnly _Values As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Inside a property accessor, CallerMemberName supplies the property's name, so each getter
    ''' reads its own key. The default is returned but never stored, so a default such as Date.Today
    ''' is worked out again on every read until a value is set. For example, an unset
    ''' EditedDateStart read just before and just after midnight gives two different days.
    ''' </summary>
    Private Function GetValue(Of T)(defaultValue As T, <CallerMemberName> Optional name As String = "") As T
        Dim stored As Object = Nothing
        ' DirectCast needs the stored object to be a T. That holds because each key is written
        ' only by SetValue from the same property, with the same T.
        Return If(_Values.TryGetValue(name, stored), DirectCast(stored, T), defaultValue)
    End Function

    ''' <summary>
    ''' Stores the value under the caller's property name and raises PropertyChanged. The one
    ''' exception is when a value is already stored and equal, and then nothing happens. An absent
    ''' key always counts as a change, even when the new value matches the getter's default: on a
    ''' new instance, setting SearchTitles to True stores True and raises the event, although the
    ''' getter already returned True.
    ''' </summary>
    Private Sub SetValue(Of T)(value As T, <CallerMemberName> Optional name As String = "")
        Dim stored As Object = Nothing
        ' The shared Equals compares the boxed values by value. So assigning the same number,
        ' date, enum or string text twice raises only one event.
        If _Values.TryGetValue(name, stored) AndAlso Equals(stored, value) Then Return
        ' A Nothing is stored as it is. After that, a String getter such as BasicSearchText
        ' returns Nothing rather than its "" default, because the default is used only while the
        ' key is absent.
        _Values(name) = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>Attributes of which all (or any, RequiredAttributesMode) must be held.</summary>
    Public Property RequiredAttributes As New List(Of ItemAttribute)
    ''' <summary>Groups of attributes of which each group needs one held.</summary>
    Public Property AlternativeAttributes As List(Of List(Of ItemAttribute))
    ''' <summary>When given, only these item types are searched (the item type switches are ignored).</summary>
    Public Property ForceItemTypes As List(Of MediaItemTypes)
    ''' <summary>Further media columns to read with each item.</summary>
    Public Property AdditionalFields As New List(Of String)
    ''' <summary>
    ''' ResetFilters replaces this with a new MediaCopyright. Because it is an auto-property, the
    ''' assignment raises no event of its own; the reset's all-properties event covers it.
    ''' </summary>
    Public Property Copyright As New MediaCopyright
    ''' <summary>
    ''' CancellationToken and SilentMode are outside _Values. They survive ResetFilters, raise no
    ''' PropertyChanged and are left out of ToString.
    ''' </summary>
    Public Property CancellationToken As CancellationToken
    Public Property SilentMode As Boolean

    Public Property AdvancedMode As Boolean
        Get
            ' In these getters, Nothing is the type's zero value: False for Boolean, 0 for
            ' numbers, a zero TimeSpan, value 0 for an enum, and a null Date? for
            ' DateHourRestrictionsDateUtc. So unless a getter names another default, each property
            ' starts off, zero or empty.
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' BasicSearchText is in KeptThroughReset, so ResetFilters keeps the typed text while clearing
    ''' the other criteria.
    ''' </summary>
    Public Property BasicSearchText As String
        Get
            Return GetValue(Of String)("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Whether the results are wanted in one category (Category) of the attributes station; the
    ''' caller keeps the results whose first category is that one.
    ''' </summary>
    Public Property UseCategory As Boolean
        Get
            Return GetValue(Of Boolean)(False)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Neither Category nor UseCategory is in KeptThroughReset, so after ResetFilters they read 0
    ''' and False again.
    ''' </summary>
    Public Property Category As Integer
        Get
            Return GetValue(Of Integer)(0)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' AttributesStationId is in KeptThroughReset, as are AdditionalInfo, LimitNumberOfResults, the
    ''' date-hour restriction pair and the override id pair below it. ResetFilters leaves their
    ''' stored values in place.
    ''' </summary>
    Public Property AttributesStationId As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property AdditionalInfo As MediaItem.AdditionalInfoEnum
        Get
            Return GetValue(Of MediaItem.AdditionalInfoEnum)(Nothing)
        End Get
        Set(value As MediaItem.AdditionalInfoEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 while unset, and ToString prints it as "limit 0".
    ''' </summary>
    Public Property LimitNumberOfResults As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property BypassDateHourRestrictions As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Declared as Date? so that "no date" can be held. GetValue's Nothing default gives a null
    ''' Date? here, not Date.MinValue.
    ''' </summary>
    Public Property DateHourRestrictionsDateUtc As Date?
        Get
            Return GetValue(Of Date?)(Nothing)
        End Get
        Set(value As Date?)
            SetValue(value)
        End Set
    End Property

    Public Property OverrideFirstMediaId As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property OverrideLastMediaId As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' This advanced id switch and its first and last ids are in KeptThroughReset. They are the
    ''' only advanced criteria that keep their values through a reset.
    ''' </summary>
    Public Property SearchMediaIdAdvanced As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property FirstMediaIdAdvanced As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property LastMediaIdAdvanced As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True. ResetFilters also sets it to True explicitly after clearing the store,
    ''' which stores the value and raises its own event.
    ''' </summary>
    Public Property SearchMediaId As Boolean
        Get
            Return GetValue(Of Boolean)(True)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchTitles As Boolean
        Get
            Return GetValue(Of Boolean)(True)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchArtists As Boolean
        Get
            Return GetValue(Of Boolean)(True)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Reads False on a new instance, but ResetFilters sets it to True. So after a reset this reads
    ''' True where a fresh instance reads False; SearchOtherInfo behaves the same way.
    ''' </summary>
    Public Property SearchItemDescription As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchOtherInfo As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' All four item type switches default to True. ResetFilters sets each of them to True and also
    ''' sets ForceItemTypes to Nothing, so after a reset the switches decide the item types again.
    ''' </summary>
    Public Property SearchItemTypeSongs As Boolean
        Get
            Return GetValue(Of Boolean)(True)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchItemTypeLinks As Boolean
        Get
            Return GetValue(Of Boolean)(True)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchItemTypeAdverts As Boolean
        Get
            Return GetValue(Of Boolean)(True)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchItemTypeOthers As Boolean
        Get
            Return GetValue(Of Boolean)(True)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The duration switch, SearchDuration and SearchDurationRange are not kept through a reset.
    ''' Afterwards they read False and zero.
    ''' </summary>
    Public Property UseSearchDurationRange As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchDuration As TimeSpan
        Get
            Return GetValue(Of TimeSpan)(Nothing)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property

    Public Property SearchDurationRange As TimeSpan
        Get
            Return GetValue(Of TimeSpan)(Nothing)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' A Use switch paired with the value beside it. The unset content type is enum value 0.
    ''' </summary>
    Public Property UseSearchContentType As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchContentType As MediaItem.ContentTypesEnum
        Get
            Return GetValue(Of MediaItem.ContentTypesEnum)(Nothing)
        End Get
        Set(value As MediaItem.ContentTypesEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The year switch, NoYear and both years are not kept through a reset. Afterwards they read
    ''' False and 0.
    ''' </summary>
    Public Property UseSearchYearRange As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property NoYear As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property FirstYear As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property LastYear As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The most-rested order, its station and its start time are all in KeptThroughReset.
    ''' </summary>
    Public Property UseOrderByMostRested As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property OrderByMostRestedStationID As Integer
        Get
            Return GetValue(Of Integer)(Nothing)
        End Get
        Set(value As Integer)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' A plain Date, so while unset it reads as Date's zero value, Date.MinValue, rather than as no
    ''' date.
    ''' </summary>
    Public Property OrderByMostRestedFromDateTimeUtc As Date
        Get
            Return GetValue(Of Date)(Nothing)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Names RequiresAll explicitly, which is the same as value 0.
    ''' </summary>
    Public Property RequiredAttributesMode As RequiredModeEnum
        Get
            Return GetValue(Of RequiredModeEnum)(RequiredModeEnum.RequiresAll)
        End Get
        Set(value As RequiredModeEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' A Search switch with its text value in ItemTitle. Like the other text values, ItemTitle
    ''' reads "" until it is set.
    ''' </summary>
    Public Property SearchItemTitle As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property ItemTitle As String
        Get
            Return GetValue(Of String)("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SearchArtistName As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property ArtistName As String
        Get
            Return GetValue(Of String)("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SearchItemDescriptionAdvanced As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property ItemDescription As String
        Get
            Return GetValue(Of String)("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SearchAlbumTitle As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Specific, the mode that uses AlbumTitle, according to the enum's summary.
    ''' </summary>
    Public Property AlbumSearchType As AlbumSearchEnum
        Get
            Return GetValue(Of AlbumSearchEnum)(AlbumSearchEnum.Specific)
        End Get
        Set(value As AlbumSearchEnum)
            SetValue(value)
        End Set
    End Property

    Public Property AlbumTitle As String
        Get
            Return GetValue(Of String)("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SearchExternalReference As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Specific, the mode that uses ExternalReference.
    ''' </summary>
    Public Property ExternalReferenceSearchType As FieldSearchTypeEnum
        Get
            Return GetValue(Of FieldSearchTypeEnum)(FieldSearchTypeEnum.Specific)
        End Get
        Set(value As FieldSearchTypeEnum)
            SetValue(value)
        End Set
    End Property

    Public Property ExternalReference As String
        Get
            Return GetValue(Of String)("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SearchNotesAdvanced As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property Notes As String
        Get
            Return GetValue(Of String)("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SearchEnding As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Reads as enum value 0 until it is set.
    ''' </summary>
    Public Property Ending As MediaItem.MediaEndingEnum
        Get
            Return GetValue(Of MediaItem.MediaEndingEnum)(Nothing)
        End Get
        Set(value As MediaItem.MediaEndingEnum)
            SetValue(value)
        End Set
    End Property

    Public Property SearchIsSweeper As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseItemType As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property ItemType As MediaItemTypes
        Get
            Return GetValue(Of MediaItemTypes)(Nothing)
        End Get
        Set(value As MediaItemTypes)
            SetValue(value)
        End Set
    End Property

    Public Property SearchTimeStretchAllowed As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property TimeStretchAllowed As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property SearchBound As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property HasBoundItem As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property HasDisplayAs As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property HasDisplayBy As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseDurationAdvanced As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' MinDurationAdvanced and MaxDurationAdvanced are Doubles that read 0 until set, and
    ''' ResetFilters returns them to 0. The setters keep no order between the two.
    ''' </summary>
    Public Property MinDurationAdvanced As Double
        Get
            Return GetValue(Of Double)(Nothing)
        End Get
        Set(value As Double)
            SetValue(value)
        End Set
    End Property

    Public Property MaxDurationAdvanced As Double
        Get
            Return GetValue(Of Double)(Nothing)
        End Get
        Set(value As Double)
            SetValue(value)
        End Set
    End Property

    Public Property UseLongExtro As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property LongExtro As Double
        Get
            Return GetValue(Of Double)(Nothing)
        End Get
        Set(value As Double)
            SetValue(value)
        End Set
    End Property

    Public Property UseMissingMedia As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseTimingDiscrepancies As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseSchedulingInhibited As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The value that UseSchedulingInhibited switches on. Both read False until they are set.
    ''' </summary>
    Public Property SchedulingInhibited As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseEditedDate As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property EditedDateType As DateSearchTypeEnum
        Get
            Return GetValue(Of DateSearchTypeEnum)(DateSearchTypeEnum.Between)
        End Get
        Set(value As DateSearchTypeEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' This date and EditedDateEnd default to Date.Today, recomputed on each read. So an unset
    ''' Between range has the same start and end.
    ''' </summary>
    Public Property EditedDateStart As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property EditedDateEnd As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property UseAddedDate As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property AddedDateType As DateSearchTypeEnum
        Get
            Return GetValue(Of DateSearchTypeEnum)(DateSearchTypeEnum.Between)
        End Get
        Set(value As DateSearchTypeEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Works like the edited-date range: the type defaults to Between and both ends default to
    ''' today's date until they are set.
    ''' </summary>
    Public Property AddedDateStart As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property AddedDateEnd As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property UseStartDate As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property StartDateType As DateSearchTypeEnum
        Get
            Return GetValue(Of DateSearchTypeEnum)(DateSearchTypeEnum.Between)
        End Get
        Set(value As DateSearchTypeEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Works like the edited-date range: the type defaults to Between and both ends default to
    ''' today's date until they are set.
    ''' </summary>
    Public Property StartDateStart As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property StartDateEnd As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property UseEndDate As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property EndDateType As DateSearchTypeEnum
        Get
            Return GetValue(Of DateSearchTypeEnum)(DateSearchTypeEnum.Between)
        End Get
        Set(value As DateSearchTypeEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Works like the edited-date range: the type defaults to Between and both ends default to
    ''' today's date until they are set.
    ''' </summary>
    Public Property EndDateStart As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property EndDateEnd As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property UseDeleteDate As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property DeleteDateType As DateSearchTypeEnum
        Get
            Return GetValue(Of DateSearchTypeEnum)(DateSearchTypeEnum.Between)
        End Get
        Set(value As DateSearchTypeEnum)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Works like the edited-date range: the type defaults to Between and both ends default to
    ''' today's date until they are set.
    ''' </summary>
    Public Property DeleteDateStart As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property DeleteDateEnd As Date
        Get
            Return GetValue(Of Date)(Date.Today)
        End Get
        Set(value As Date)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRTitle As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRPerformer As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRRecordingNo As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRLabel As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRComposer As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRLyricist As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRPublisher As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRPromoter As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRAddress As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRISRC As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRPRS As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRLicense As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRTotalDuration As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRMusicDuration As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRCustom1 As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRCustom2 As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRCustom3 As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRCustom4 As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Each of these four Min/Max switches has a TimeSpan bound with a matching name below.
    ''' </summary>
    Public Property UseCRTotalDurationMin As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRTotalDurationMax As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRMusicDurationMin As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property UseCRMusicDurationMax As Boolean
        Get
            Return GetValue(Of Boolean)(Nothing)
        End Get
        Set(value As Boolean)
            SetValue(value)
        End Set
    End Property

    Public Property CopyrightTotalDurationMin As TimeSpan
        Get
            Return GetValue(Of TimeSpan)(Nothing)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property

    Public Property CopyrightTotalDurationMax As TimeSpan
        Get
            Return GetValue(Of TimeSpan)(Nothing)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property

    Public Property CopyrightMusicDurationMin As TimeSpan
        Get
            Return GetValue(Of TimeSpan)(Nothing)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property

    Public Property CopyrightMusicDurationMax As TimeSpan
        Get
            Return GetValue(Of TimeSpan)(Nothing)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Builds a one-line description for logs. For example, basic mode with BasicSearchText "rain",
    ''' AttributesStationId 3 and LimitNumberOfResults 50 gives "Basic 'rain', station 3, limit 50,
    ''' info " followed by the AdditionalInfo enum's text. The If result is joined to the suffix, so
    ''' advanced mode gets "Advanced" with the same suffix, and no advanced criteria are printed.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return If(AdvancedMode, "Advanced", $"Basic '{BasicSearchText}'") & $", station {AttributesStationId}, limit {LimitNumberOfResults}, info {AdditionalInfo}"
    End Function

End Class
