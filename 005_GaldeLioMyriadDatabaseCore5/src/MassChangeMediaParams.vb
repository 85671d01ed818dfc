Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Holds the settings for a mass change of media items, where each Use flag says whether its value
''' is applied. Setters raise PropertyChanged for WPF bindings only when the stored value actually
''' changes.
''' </summary>
Public Class MassChangeMediaParams
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Bindings match on the name string carried by this event. The class raises it for stored
    ''' properties and also for computed ones such as HasAnyChanges, the IsItemType flags and the
    ''' Station lists. A binding on a computed property therefore refreshes only when some setter
    ''' names that property explicitly.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' This method is public, so code outside the class can also push a refresh by name. The name
    ''' must match a property exactly. RaiseEvent does nothing when no handler is attached, so calls
    ''' made before any binding exists have no effect.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    ReadOnly Property HasAnyChanges As Boolean
        Get
            If UseItemTitle = True Then Return True
            If UseAddArtist = True Then Return True
            If UseRemoveArtist = True Then Return True
            If UseDescription = True Then Return True
            If UseDisplayAs = True Then Return True
            If UseDisplayBy = True Then Return True
            If UseItemType = True Then Return True
            If UseSetAsSweeper = True Then Return True
            If UseEndingType = True Then Return True
            If UseTimeStretch = True Then Return True
            If UseAlbumTitle = True Then Return True
            If UseFirstReleaseYear = True Then Return True
            If UseOutCue = True Then Return True

            ' Only the start, end and delete date flags are read here. The advert date flags do
            ' not count towards HasAnyChanges.
            If UseStartDateTime = True Then Return True
            If UseEndDateTime = True Then Return True
            If UseDeleteDateTime = True Then Return True
            ' CustomColours is the colour flag read here. UseCustomColours, which choosing a
            ' colour switches on, is not read.
            If CustomColours = True Then Return True
            ' Either scheduling flag is enough on its own to report a change.
            If UseAllowScheduling = True OrElse UseApplyHourRestrictionsPreset = True Then Return True

            ' Or evaluates every operand, unlike OrElse. All operands are plain Boolean property
            ' reads, so the result is the same either way.
            If UseCategory = True Or UseSecondaryCategory = True Or UseType = True Or UseGender = True Or UseEra = True Then Return True
            ' A custom field counts when its IsEnabled is True, and an empty list adds nothing.
            ' Any stops at the first enabled field.
            If CustomFields.Where(Function(item) item.IsEnabled).Any Then Return True
            If HasCopyrightChanges = True Then Return True
            If HasNotesChanges = True Then Return True
            Return False
        End Get
    End Property
    ReadOnly Property HasCopyrightChanges As Boolean
        Get
            If UseCRTitle = True Then Return True
            If UseCRPerformer = True Then Return True
            If UseCRRecordingNumber = True Then Return True
            If UseCRRecordLabel = True Then Return True
            If UseCRComposer = True Then Return True
            If UseCRPublisher = True Then Return True
            If UseCRPRS = True Then Return True
            If UseCRCustom1 = True Then Return True
            If UseCRCustom2 = True Then Return True
            If UseCRCustom3 = True Then Return True
            If UseCRCustom4 = True Then Return True
            If UseCRISRC = True Then Return True
            If UseCRLicense = True Then Return True
            If UseCRLyricist = True Then Return True
            If UseCRPromoter = True Then Return True
            If UseCRAddress = True Then Return True
            If Copyright.HasMusicDurationOverride = True Then Return True
            If Copyright.HasTotalDurationOverride = True Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The NoteChangeType setter raises NoteChangeType and HasAnyChanges, but never this name.
    ''' </summary>
    ReadOnly Property HasNotesChanges As Boolean
        Get
            ' PurgeAll and Add both count as changes; only KeepExisting leaves notes alone.
            If NoteChangeType = ChangeNoteTypeEnum.KeepExisting Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The field starts as Nothing. HasAnyChanges and GetProps do not read it.
    ''' </summary>
    Private _NoteType As NoteType
    Public Property NoteType As NoteType
        Get
            Return _NoteType
        End Get
        Set(value As NoteType)
            ' While the field is Nothing, every assignment is stored and raises a change,
            ' including assigning Nothing again. Once the field is set, an equal value is ignored.
            If _NoteType IsNot Nothing Then
                If _NoteType.Equals(value) Then Exit Property
            End If
            _NoteType = value
            NotifyPropertyChanged("NoteType")
        End Set
    End Property
    ''' <summary>
    ''' Defaulting to KeepExisting keeps HasNotesChanges, and so HasAnyChanges, False for a new
    ''' instance. It also keeps noteChangeType out of GetProps.
    ''' </summary>
    Private _NoteChangeType As ChangeNoteTypeEnum = ChangeNoteTypeEnum.KeepExisting
    Public Property NoteChangeType As ChangeNoteTypeEnum
        Get
            Return _NoteChangeType
        End Get
        Set(value As ChangeNoteTypeEnum)
            ' Enum Equals compares the underlying numbers, so assigning the current mode again
            ' returns before any event is raised.
            If _NoteChangeType.Equals(value) Then Exit Property
            _NoteChangeType = value
            NotifyPropertyChanged("NoteChangeType")
            ' HasNotesChanges, and through it HasAnyChanges, depends on this value.
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    ''' <summary>
    ''' Defaults to an empty list, so it is never Nothing unless Nothing is assigned.
    ''' </summary>
    Public Property MediaItems As List(Of MediaItemViewModel) = New List(Of MediaItemViewModel)
    Public Sub New()

    End Sub

    ''' <summary>
    ''' items is stored in a List property, so at run time it must actually be a List(Of
    ''' MediaItemViewModel); any other sequence fails the conversion. The caller's list is stored,
    ''' not copied.
    ''' </summary>
    Public Sub New(items As IEnumerable(Of MediaItemViewModel))
        MediaItems = items
    End Sub
    Private Sub _Copyright_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Copyright.PropertyChanged
        Select Case e.PropertyName
            Case "HasTotalDurationOverride"
                NotifyPropertyChanged("HasAnyChanges")
            Case "HasMusicDurationOverride"
                NotifyPropertyChanged("HasAnyChanges")
        End Select
    End Sub

    ''' <summary>
    ''' Each Use flag follows this pattern. An unchanged value returns early; a new value is stored,
    ''' then its own name and HasAnyChanges are raised. Any flag that HasAnyChanges reads must raise
    ''' HasAnyChanges as well, or bindings on HasAnyChanges keep their old value.
    ''' </summary>
    Private _UseItemTitle As Boolean
    Property UseItemTitle As Boolean
        Get
            Return _UseItemTitle
        End Get
        Set(value As Boolean)
            If _UseItemTitle.Equals(value) Then Exit Property
            _UseItemTitle = value
            NotifyPropertyChanged("UseItemTitle")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _ItemTitle As String
    ''' <summary>
    ''' The title text itself is read neither by HasAnyChanges nor by GetProps; only UseItemTitle is
    ''' read.
    ''' </summary>
    Property ItemTitle As String
        Get
            Return _ItemTitle
        End Get
        Set(value As String)
            ' The same rule applies to the text values: while the field is Nothing, any assignment
            ' raises a change. String.Equals is ordinal and case-sensitive, so a change of case
            ' alone is stored.
            If _ItemTitle IsNot Nothing Then
                If _ItemTitle.Equals(value) Then Exit Property
            End If
            _ItemTitle = value
            NotifyPropertyChanged("ItemTitle")
        End Set
    End Property
    ''' <summary>
    ''' This flag goes with AddArtistName and AddArtistType. GetProps reports it under the key
    ''' firstArtist.
    ''' </summary>
    Private _UseAddArtist As Boolean
    Property UseAddArtist As Boolean
        Get
            Return _UseAddArtist
        End Get
        Set(value As Boolean)
            If _UseAddArtist.Equals(value) Then Exit Property
            _UseAddArtist = value
            NotifyPropertyChanged("UseAddArtist")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property

    ''' <summary>
    ''' The text setters raise only their own name, never HasAnyChanges, because HasAnyChanges reads
    ''' only the Use flags.
    ''' </summary>
    Private _AddArtistName As String
    Property AddArtistName As String
        Get
            Return _AddArtistName
        End Get
        Set(value As String)
            If _AddArtistName IsNot Nothing Then
                If _AddArtistName.Equals(value) Then Exit Property
            End If
            _AddArtistName = value
            NotifyPropertyChanged("AddArtistName")
        End Set
    End Property
    ''' <summary>
    ''' AddArtistType starts at Append, whose number is 0.
    ''' </summary>
    Private _AddArtistType As AddArtistTypeEnum = AddArtistTypeEnum.Append
    Property AddArtistType As AddArtistTypeEnum
        Get
            Return _AddArtistType
        End Get
        Set(value As AddArtistTypeEnum)
            If _AddArtistType.Equals(value) Then Exit Property
            _AddArtistType = value
            NotifyPropertyChanged("AddArtistType")
        End Set
    End Property
    Private _UseRemoveArtist As Boolean
    ''' <summary>
    ''' Like the other main flags, this counts towards HasAnyChanges on its own.
    ''' </summary>
    Property UseRemoveArtist As Boolean
        Get
            Return _UseRemoveArtist
        End Get
        Set(value As Boolean)
            If _UseRemoveArtist.Equals(value) Then Exit Property
            _UseRemoveArtist = value
            NotifyPropertyChanged("UseRemoveArtist")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _RemoveArtistName As String
    Property RemoveArtistName As String
        Get
            Return _RemoveArtistName
        End Get
        Set(value As String)
            If _RemoveArtistName IsNot Nothing Then
                If _RemoveArtistName.Equals(value) Then Exit Property
            End If
            _RemoveArtistName = value
            NotifyPropertyChanged("RemoveArtistName")
        End Set
    End Property
    Private _UseDescription As Boolean
    Property UseDescription As Boolean
        Get
            Return _UseDescription
        End Get
        Set(value As Boolean)
            If _UseDescription.Equals(value) Then Exit Property
            _UseDescription = value
            NotifyPropertyChanged("UseDescription")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _Description As String
    ''' <summary>
    ''' Description and the other display texts below follow the same Nothing rule as ItemTitle.
    ''' </summary>
    Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If _Description IsNot Nothing Then
                If _Description.Equals(value) Then Exit Property
            End If
            _Description = value
            NotifyPropertyChanged("Description")
        End Set
    End Property
    Private _UseDisplayAs As Boolean
    Property UseDisplayAs As Boolean
        Get
            Return _UseDisplayAs
        End Get
        Set(value As Boolean)
            If _UseDisplayAs.Equals(value) Then Exit Property
            _UseDisplayAs = value
            NotifyPropertyChanged("UseDisplayAs")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _DisplayAs As String
    Property DisplayAs As String
        Get
            Return _DisplayAs
        End Get
        Set(value As String)
            If _DisplayAs IsNot Nothing Then
                If _DisplayAs.Equals(value) Then Exit Property
            End If
            _DisplayAs = value
            NotifyPropertyChanged("DisplayAs")
        End Set
    End Property
    Private _UseDisplayBy As Boolean
    Property UseDisplayBy As Boolean
        Get
            Return _UseDisplayBy
        End Get
        Set(value As Boolean)
            If _UseDisplayBy.Equals(value) Then Exit Property
            _UseDisplayBy = value
            NotifyPropertyChanged("UseDisplayBy")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _DisplayBy As String
    Property DisplayBy As String
        Get
            Return _DisplayBy
        End Get
        Set(value As String)
            If _DisplayBy IsNot Nothing Then
                If _DisplayBy.Equals(value) Then Exit Property
            End If
            _DisplayBy = value
            NotifyPropertyChanged("DisplayBy")
        End Set
    End Property
    Private _UseItemType As Boolean
    ''' <summary>
    ''' Besides the HasAnyChanges and IsItemType notifications, turning this off clears the
    ''' category, type, gender, era and tag choices. Turning it back on restores none of them, so
    ''' after a turn-off the numbers stay at -1 until ItemType changes or they are set again. Before
    ''' any turn-off they are 0, the Integer default.
    ''' </summary>
    Property UseItemType As Boolean
        Get
            Return _UseItemType
        End Get
        Set(value As Boolean)
            If _UseItemType.Equals(value) Then Exit Property
            _UseItemType = value
            NotifyPropertyChanged("UseItemType")
            NotifyPropertyChanged("HasAnyChanges")
            ' These three all return False while UseItemType is off, so they must be refreshed
            ' together with it.
            NotifyPropertyChanged("IsItemTypeSchedulable")
            NotifyPropertyChanged("IsItemTypeTimeStretchable")
            NotifyPropertyChanged("IsItemTypeCategorisable")
            ' Reset any stored defaults
            If Not _UseItemType Then
                ' The numbers are set to -1, which matches no list entry because entries are 0 or
                ' above. The flags are cleared so HasAnyChanges and GetProps stop counting them.
                UseCategory = False
                UseSecondaryCategory = False
                ' The numbers go through their setters, so each raises its own change only when it
                ' actually moves to -1. Example: a Category of 2 raises Category, while a Category
                ' already at -1 raises nothing.
                Category = -1
                SecondaryCategory = -1
                Era = -1
                Gender = -1
                Type = -1
                UseEra = False
                UseGender = False
                UseType = False
                ' TagsMode goes through its setter, so only a mode other than None raises TagsMode
                ' here.
                TagsMode = TagsModeEnum.None
                ' Only the tag list for the current ItemType is cleared; cached lists for other
                ' item types keep their selections. StationTags returns Nothing when attributes
                ' were never loaded and no list is cached, and For Each over Nothing throws.
                ' Attributes must therefore be loaded before UseItemType is turned off.
                For Each item In StationTags
                    ' Reading StationTags here may first build and cache the tag list for the
                    ' current type, which raises StationTags. Selections are cleared on the
                    ' existing wrappers, so a list already bound keeps its instance.
                    item.IsSelected = False
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Defaults to LibraryMusic, which is one of the time-stretchable types.
    ''' </summary>
    Private _ItemType As MyriadMediaEngineCore5.MediaItemTypes = MediaItemTypes.LibraryMusic
    ''' <summary>
    ''' Every Station list and each ItemType-dependent flag is worked out from ItemType on read, so
    ''' all their names are raised before the defaults below are reset. If a handler of these
    ''' notifications reads a Station list, the list for the new type is built and cached at that
    ''' moment. The cache checks below then find it.
    ''' </summary>
    Property ItemType As MyriadMediaEngineCore5.MediaItemTypes
        Get
            Return _ItemType
        End Get
        Set(value As MyriadMediaEngineCore5.MediaItemTypes)
            If _ItemType.Equals(value) Then Exit Property
            _ItemType = value
            NotifyPropertyChanged("ItemType")
            NotifyPropertyChanged("ItemTypeHasExtendedAttributes")
            NotifyPropertyChanged("ItemTypeHasTagAttributes")
            NotifyPropertyChanged("StationCategories")
            NotifyPropertyChanged("StationTypes")
            NotifyPropertyChanged("StationGenders")
            NotifyPropertyChanged("StationEras")
            NotifyPropertyChanged("StationTags")
            NotifyPropertyChanged("IsItemTypeSchedulable")
            NotifyPropertyChanged("IsItemTypeTimeStretchable")
            NotifyPropertyChanged("IsItemTypeCategorisable")

            ' IsItemTypeSchedulable is also False while UseItemType is off. The scheduling flags
            ' are cleared so none survives for a type that cannot be scheduled.
            If IsItemTypeSchedulable = False Then
                ' These go through their setters, so each flag that was on raises its own change
                ' and HasAnyChanges.
                UseAllowScheduling = False
                UseApplyHourRestrictionsPreset = False
            End If

            ' Reset any stored defaults
            _Category = -1
            _SecondaryCategory = -1

            If _CategoriesByItemType IsNot Nothing AndAlso _CategoriesByItemType.ContainsKey(_ItemType) AndAlso _CategoriesByItemType(_ItemType).Count > 0 Then
                ' Index 0 of every cached category list is the zero "none" entry. For a type whose
                ' list has been read, both categories therefore become 0. A type whose list was
                ' never read keeps -1. Only the private cache is consulted, not StationCategories,
                ' so this step never builds a list.
                Category = _CategoriesByItemType(_ItemType)(0).AttributeNumber
                SecondaryCategory = _CategoriesByItemType(_ItemType)(0).AttributeNumber
            End If
            ' Type, Era and Gender are not set to -1 first. When the new type has no cached list,
            ' they keep the number chosen for the previous type.
            If _TypesByItemType IsNot Nothing AndAlso _TypesByItemType.ContainsKey(_ItemType) Then
                ' A list built by StationTypes always begins with the zero entry, so the count is
                ' above 0 for any cached type and Type becomes 0. Example: Type 4 chosen under the
                ' old type becomes 0 once the new type's list is cached.
                If _TypesByItemType(_ItemType).Count > 0 Then
                    Type = _TypesByItemType(_ItemType)(0).AttributeNumber
                End If
                ' Raised even when the number did not change, so a bound selector re-resolves its
                ' selection against the list for the new item type.
                NotifyPropertyChanged("Type")
            End If
            ' Era follows the same steps as Type. It becomes 0 from a cached list, or it keeps the
            ' previous number, and the Era change is raised whenever a list is cached.
            If _ErasByItemType IsNot Nothing AndAlso _ErasByItemType.ContainsKey(_ItemType) Then
                If _ErasByItemType(_ItemType).Count > 0 Then
                    Era = _ErasByItemType(_ItemType)(0).AttributeNumber
                End If
                NotifyPropertyChanged("Era")
            End If
            ' Gender follows the same steps as Type and Era.
            If _GendersByItemType IsNot Nothing AndAlso _GendersByItemType.ContainsKey(_ItemType) Then
                If _GendersByItemType(_ItemType).Count > 0 Then
                    Gender = _GendersByItemType(_ItemType)(0).AttributeNumber
                End If
                NotifyPropertyChanged("Gender")
            End If
        End Set
    End Property
    ''' <summary>
    ''' This delegates to MediaItem's shared rule for the current ItemType. Its value changes only
    ''' when ItemType does, which is why the ItemType setter raises this name.
    ''' </summary>
    ReadOnly Property ItemTypeHasExtendedAttributes() As Boolean
        Get
            Return MediaItem.GetItemTypeHasExtendedAttributes(ItemType)
        End Get
    End Property
    ''' <summary>
    ''' As with extended attributes, this is re-read whenever the ItemType setter raises its name.
    ''' </summary>
    ReadOnly Property ItemTypeHasTagAttributes() As Boolean
        Get
            Return MediaItem.GetItemTypeHasTagAttributes(ItemType)
        End Get
    End Property
    Private _UseCategory As Boolean
    ''' <summary>
    ''' UseCategory is cleared together with UseSecondaryCategory when UseItemType is turned off.
    ''' </summary>
    Property UseCategory As Boolean
        Get
            Return _UseCategory
        End Get
        Set(value As Boolean)
            If _UseCategory.Equals(value) Then Exit Property
            _UseCategory = value
            NotifyPropertyChanged("UseCategory")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _Category As Integer
    ''' <summary>
    ''' The value is an AttributeNumber, not a list index. 0 is the inserted none entry and -1
    ''' matches no entry. A new instance starts at 0 through the Integer default, not at -1.
    ''' </summary>
    Property Category As Integer
        Get
            Return _Category
        End Get
        Set(value As Integer)
            If _Category.Equals(value) Then Exit Property
            _Category = value
            NotifyPropertyChanged("Category")
        End Set
    End Property
    Private _UseSecondaryCategory As Boolean
    Property UseSecondaryCategory As Boolean
        Get
            Return _UseSecondaryCategory
        End Get
        Set(value As Boolean)
            If _UseSecondaryCategory.Equals(value) Then Exit Property
            _UseSecondaryCategory = value
            NotifyPropertyChanged("UseSecondaryCategory")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _SecondaryCategory As Integer
    ''' <summary>
    ''' The secondary category draws on the same category list as Category and is reset together
    ''' with it on every ItemType change.
    ''' </summary>
    Property SecondaryCategory As Integer
        Get
            Return _SecondaryCategory
        End Get
        Set(value As Integer)
            If _SecondaryCategory.Equals(value) Then Exit Property
            _SecondaryCategory = value
            NotifyPropertyChanged("SecondaryCategory")
        End Set
    End Property
    Private _UseType As Boolean
    Property UseType As Boolean
        Get
            Return _UseType
        End Get
        Set(value As Boolean)
            If _UseType.Equals(value) Then Exit Property
            _UseType = value
            NotifyPropertyChanged("UseType")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _Type As Integer
    ''' <summary>
    ''' Besides this setter, StationTypes raises Type after first building a list, and the ItemType
    ''' setter raises it too. Both can do so without the number changing.
    ''' </summary>
    Property Type As Integer
        Get
            Return _Type
        End Get
        Set(value As Integer)
            If _Type.Equals(value) Then Exit Property
            _Type = value
            NotifyPropertyChanged("Type")
        End Set
    End Property
    Private _UseGender As Boolean
    Property UseGender As Boolean
        Get
            Return _UseGender
        End Get
        Set(value As Boolean)
            If _UseGender.Equals(value) Then Exit Property
            _UseGender = value
            NotifyPropertyChanged("UseGender")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _Gender As Integer
    ''' <summary>
    ''' Gender is also raised by StationGenders after a list is built, and by the ItemType setter
    ''' when a list is cached.
    ''' </summary>
    Property Gender As Integer
        Get
            Return _Gender
        End Get
        Set(value As Integer)
            If _Gender.Equals(value) Then Exit Property
            _Gender = value
            NotifyPropertyChanged("Gender")
        End Set
    End Property
    Private _UseEra As Boolean
    Property UseEra As Boolean
        Get
            Return _UseEra
        End Get
        Set(value As Boolean)
            If _UseEra.Equals(value) Then Exit Property
            _UseEra = value
            NotifyPropertyChanged("UseEra")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _Era As Integer
    ''' <summary>
    ''' Era is also raised by StationEras after a list is built, and by the ItemType setter when a
    ''' list is cached.
    ''' </summary>
    Property Era As Integer
        Get
            Return _Era
        End Get
        Set(value As Integer)
            If _Era.Equals(value) Then Exit Property
            _Era = value
            NotifyPropertyChanged("Era")
        End Set
    End Property
    Private _TagsMode As TagsModeEnum = TagsModeEnum.None
    ''' <summary>
    ''' TagsMode starts at None, which keeps tag entries out of GetProps. Only Add and Remove lead
    ''' GetProps to report the selected tag count.
    ''' </summary>
    Property TagsMode As TagsModeEnum
        Get
            Return _TagsMode
        End Get
        Set(value As TagsModeEnum)
            If _TagsMode.Equals(value) Then Exit Property
            _TagsMode = value
            NotifyPropertyChanged("TagsMode")
        End Set
    End Property
    Private _UseSetAsSweeper As Boolean
    Property UseSetAsSweeper As Boolean
        Get
            Return _UseSetAsSweeper
        End Get
        Set(value As Boolean)
            If _UseSetAsSweeper.Equals(value) Then Exit Property
            _UseSetAsSweeper = value
            NotifyPropertyChanged("UseSetAsSweeper")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property

    Private _SetAsSweeper As Boolean
    ''' <summary>
    ''' GetProps writes this value itself rather than the flag. While UseSetAsSweeper is on, the
    ''' entry can therefore read "False".
    ''' </summary>
    Property SetAsSweeper As Boolean
        Get
            Return _SetAsSweeper
        End Get
        Set(value As Boolean)
            If _SetAsSweeper.Equals(value) Then Exit Property
            _SetAsSweeper = value
            NotifyPropertyChanged("SetAsSweeper")
        End Set
    End Property
    Private _UseEndingType As Boolean
    Property UseEndingType As Boolean
        Get
            Return _UseEndingType
        End Get
        Set(value As Boolean)
            If _UseEndingType.Equals(value) Then Exit Property
            _UseEndingType = value
            NotifyPropertyChanged("UseEndingType")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _EndingType As MyriadMediaEngineCore5.MediaItem.MediaEndingEnum = MyriadMediaEngineCore5.MediaItem.MediaEndingEnum.NonSpecific
    ''' <summary>
    ''' EndingType starts at NonSpecific. GetProps writes it as its enum number, not its name.
    ''' </summary>
    Property EndingType As MyriadMediaEngineCore5.MediaItem.MediaEndingEnum
        Get
            Return _EndingType
        End Get
        Set(value As MyriadMediaEngineCore5.MediaItem.MediaEndingEnum)
            If _EndingType.Equals(value) Then Exit Property
            _EndingType = value
            NotifyPropertyChanged("EndingType")
        End Set
    End Property

    Private _NoteTypes As ObservableCollection(Of NoteType)
    ''' <summary>
    ''' NoteTypes starts as Nothing and, unlike Notes, has no getter fallback. Bindings therefore
    ''' see Nothing until a collection is assigned.
    ''' </summary>
    Property NoteTypes As ObservableCollection(Of NoteType)
        Get
            Return _NoteTypes
        End Get
        Set(value As ObservableCollection(Of NoteType))
            ' ObservableCollection compares by reference, so assigning the same instance again
            ' raises nothing. Changes to its contents are reported by the collection itself.
            If _NoteTypes Is Nothing OrElse _NoteTypes.Equals(value) = False Then
                _NoteTypes = value
                NotifyPropertyChanged("NoteTypes")
            End If
        End Set
    End Property
    Private _Notes As ObservableCollection(Of MediaNote) = New ObservableCollection(Of MediaNote)
    Property Notes As ObservableCollection(Of MediaNote)
        Get
            ' If Nothing was assigned through the setter, it is replaced on the next read, so this
            ' getter never returns Nothing.
            If _Notes Is Nothing Then
                _Notes = New ObservableCollection(Of MediaNote)
            End If
            Return _Notes
        End Get
        Set(value As ObservableCollection(Of MediaNote))
            ' Assigning Nothing raises Notes once. The next read then creates an empty collection,
            ' but raises nothing for it.
            If _Notes Is Nothing OrElse _Notes.Equals(value) = False Then
                _Notes = value
                NotifyPropertyChanged("Notes")
            End If
        End Set
    End Property
    ReadOnly Property IsItemTypeCategorisable As Boolean
        Get
            Return UseItemType AndAlso MediaItem.GetIsItemTypeCategorisable(ItemType)
        End Get
    End Property
    ReadOnly Property IsItemTypeSchedulable As Boolean
        Get
            ' Spot counts as schedulable whatever GetIsItemTypeSchedulable says.
            Return UseItemType AndAlso (MediaItem.GetIsItemTypeSchedulable(ItemType) OrElse ItemType = MediaItemTypes.Spot)
        End Get
    End Property
    ReadOnly Property IsItemTypeTimeStretchable As Boolean
        Get
            ' Only LibraryMusic and PlaylistAudio can take a time-stretch change.
            Return UseItemType AndAlso (ItemType = MediaItemTypes.LibraryMusic OrElse ItemType = MediaItemTypes.PlaylistAudio)
        End Get
    End Property
    Private _UseAllowScheduling As Boolean
    Property UseAllowScheduling As Boolean
        Get
            Return _UseAllowScheduling
        End Get
        Set(value As Boolean)
            If _UseAllowScheduling.Equals(value) Then Exit Property
            _UseAllowScheduling = value
            ' A preset is only applied together with a scheduling change, so turning that change
            ' off also drops the preset flag.
            If _UseAllowScheduling = False Then
                UseApplyHourRestrictionsPreset = False
            End If
            ' The preset flag is cleared before these names are raised. A handler of
            ' UseAllowScheduling therefore already sees the preset flag off.
            NotifyPropertyChanged("UseAllowScheduling")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _AllowScheduling As Boolean = True
    ''' <summary>
    ''' AllowScheduling starts True. HasAnyChanges does not read it, so its setter raises only its
    ''' own name. GetProps writes this value under AllowScheduling while UseAllowScheduling is on.
    ''' </summary>
    Property AllowScheduling As Boolean
        Get
            Return _AllowScheduling
        End Get
        Set(value As Boolean)
            If _AllowScheduling.Equals(value) Then Exit Property
            _AllowScheduling = value
            ' Likewise, disallowing scheduling drops the preset flag, because a preset only goes
            ' with allowed scheduling.
            If _AllowScheduling = False Then
                UseApplyHourRestrictionsPreset = False
            End If
            NotifyPropertyChanged("AllowScheduling")
        End Set
    End Property
    Private _UseApplyHourRestrictionsPreset As Boolean
    ''' <summary>
    ''' This flag counts towards HasAnyChanges on its own. The UseAllowScheduling and
    ''' AllowScheduling setters turn it off, and the ItemType setter does so for a type that cannot
    ''' be scheduled.
    ''' </summary>
    Property UseApplyHourRestrictionsPreset As Boolean
        Get
            Return _UseApplyHourRestrictionsPreset
        End Get
        Set(value As Boolean)
            If _UseApplyHourRestrictionsPreset.Equals(value) Then Exit Property
            _UseApplyHourRestrictionsPreset = value
            NotifyPropertyChanged("UseApplyHourRestrictionsPreset")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property

    ''' <summary>
    ''' The preset list starts empty. Because the initializer bypasses the setter,
    ''' SelectedHourRestrictionPreset stays Nothing until a list is assigned or a preset is chosen.
    ''' </summary>
    Private _HourRestrictionsPresets As New ObservableCollection(Of PresetItem)
    Property HourRestrictionsPresets As ObservableCollection(Of PresetItem)
        Get
            Return _HourRestrictionsPresets
        End Get
        Set(value As ObservableCollection(Of PresetItem))
            If _HourRestrictionsPresets Is Nothing OrElse _HourRestrictionsPresets.Equals(value) = False Then
                _HourRestrictionsPresets = value
                NotifyPropertyChanged("HourRestrictionsPresets")
                ' Replacing the list selects its first preset, or Nothing when the new list is
                ' empty or Nothing.
                SelectedHourRestrictionPreset = _HourRestrictionsPresets?.FirstOrDefault
            End If
        End Set
    End Property
    Private _SelectedHourRestrictionPreset As PresetItem
    Property SelectedHourRestrictionPreset As PresetItem
        Get
            Return _SelectedHourRestrictionPreset
        End Get
        Set(value As PresetItem)
            ' While nothing is selected, any assignment raises a change, even assigning Nothing
            ' again. After that, a preset that is equal by PresetItem's Equals is ignored.
            If _SelectedHourRestrictionPreset Is Nothing OrElse _SelectedHourRestrictionPreset.Equals(value) = False Then
                _SelectedHourRestrictionPreset = value
                NotifyPropertyChanged("SelectedHourRestrictionPreset")
            End If
        End Set
    End Property
    ''' <summary>
    ''' WithEvents lets _Copyright_PropertyChanged follow whichever object is assigned.
    ''' </summary>
    Private WithEvents _Copyright As MediaCopyright = New MediaCopyright
    Property Copyright As MediaCopyright
        Get
            Return _Copyright
        End Get
        Set(value As MediaCopyright)
            If _Copyright Is Nothing OrElse _Copyright.Equals(value) = False Then
                _Copyright = value
                NotifyPropertyChanged("Copyright")
            End If
        End Set
    End Property
    Private _UseCRTitle As Boolean
    Property UseCRTitle As Boolean
        Get
            Return _UseCRTitle
        End Get
        Set(value As Boolean)
            If _UseCRTitle.Equals(value) Then Exit Property
            _UseCRTitle = value
            NotifyPropertyChanged("UseCRTitle")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRPerformer As Boolean
    Property UseCRPerformer As Boolean
        Get
            Return _UseCRPerformer
        End Get
        Set(value As Boolean)
            If _UseCRPerformer.Equals(value) Then Exit Property
            _UseCRPerformer = value
            NotifyPropertyChanged("UseCRPerformer")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRRecordingNumber As Boolean
    Property UseCRRecordingNumber As Boolean
        Get
            Return _UseCRRecordingNumber
        End Get
        Set(value As Boolean)
            If _UseCRRecordingNumber.Equals(value) Then Exit Property
            _UseCRRecordingNumber = value
            NotifyPropertyChanged("UseCRRecordingNumber")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRRecordLabel As Boolean
    Property UseCRRecordLabel As Boolean
        Get
            Return _UseCRRecordLabel
        End Get
        Set(value As Boolean)
            If _UseCRRecordLabel.Equals(value) Then Exit Property
            _UseCRRecordLabel = value
            NotifyPropertyChanged("UseCRRecordLabel")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRComposer As Boolean
    Property UseCRComposer As Boolean
        Get
            Return _UseCRComposer
        End Get
        Set(value As Boolean)
            If _UseCRComposer.Equals(value) Then Exit Property
            _UseCRComposer = value
            NotifyPropertyChanged("UseCRComposer")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRPublisher As Boolean
    Property UseCRPublisher As Boolean
        Get
            Return _UseCRPublisher
        End Get
        Set(value As Boolean)
            If _UseCRPublisher.Equals(value) Then Exit Property
            _UseCRPublisher = value
            NotifyPropertyChanged("UseCRPublisher")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRPRS As Boolean
    Property UseCRPRS As Boolean
        Get
            Return _UseCRPRS
        End Get
        Set(value As Boolean)
            If _UseCRPRS.Equals(value) Then Exit Property
            _UseCRPRS = value
            NotifyPropertyChanged("UseCRPRS")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRCustom1 As Boolean
    Property UseCRCustom1 As Boolean
        Get
            Return _UseCRCustom1
        End Get
        Set(value As Boolean)
            If _UseCRCustom1.Equals(value) Then Exit Property
            _UseCRCustom1 = value
            NotifyPropertyChanged("UseCRCustom1")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRCustom2 As Boolean
    Property UseCRCustom2 As Boolean
        Get
            Return _UseCRCustom2
        End Get
        Set(value As Boolean)
            If _UseCRCustom2.Equals(value) Then Exit Property
            _UseCRCustom2 = value
            NotifyPropertyChanged("UseCRCustom2")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRCustom3 As Boolean
    Property UseCRCustom3 As Boolean
        Get
            Return _UseCRCustom3
        End Get
        Set(value As Boolean)
            If _UseCRCustom3.Equals(value) Then Exit Property
            _UseCRCustom3 = value
            NotifyPropertyChanged("UseCRCustom3")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRCustom4 As Boolean
    Property UseCRCustom4 As Boolean
        Get
            Return _UseCRCustom4
        End Get
        Set(value As Boolean)
            If _UseCRCustom4.Equals(value) Then Exit Property
            _UseCRCustom4 = value
            NotifyPropertyChanged("UseCRCustom4")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRISRC As Boolean
    Property UseCRISRC As Boolean
        Get
            Return _UseCRISRC
        End Get
        Set(value As Boolean)
            If _UseCRISRC.Equals(value) Then Exit Property
            _UseCRISRC = value
            NotifyPropertyChanged("UseCRISRC")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRLicense As Boolean
    Property UseCRLicense As Boolean
        Get
            Return _UseCRLicense
        End Get
        Set(value As Boolean)
            If _UseCRLicense.Equals(value) Then Exit Property
            _UseCRLicense = value
            NotifyPropertyChanged("UseCRLicense")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRLyricist As Boolean
    Property UseCRLyricist As Boolean
        Get
            Return _UseCRLyricist
        End Get
        Set(value As Boolean)
            If _UseCRLyricist.Equals(value) Then Exit Property
            _UseCRLyricist = value
            NotifyPropertyChanged("UseCRLyricist")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCRPromoter As Boolean
    Property UseCRPromoter As Boolean
        Get
            Return _UseCRPromoter
        End Get
        Set(value As Boolean)
            If _UseCRPromoter.Equals(value) Then Exit Property
            _UseCRPromoter = value
            NotifyPropertyChanged("UseCRPromoter")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _useCRAddress As Boolean
    ''' <summary>
    ''' The field is spelled with a lower-case u, but the raised name must match the property,
    ''' UseCRAddress, for bindings to refresh.
    ''' </summary>
    Property UseCRAddress As Boolean
        Get
            Return _useCRAddress
        End Get
        Set(value As Boolean)
            If _useCRAddress.Equals(value) Then Exit Property
            _useCRAddress = value
            NotifyPropertyChanged("UseCRAddress")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseTimeStretch As Boolean
    ''' <summary>
    ''' GetProps writes TimeStretchAllowed under timeStretchAllowed, not this flag.
    ''' </summary>
    Property UseTimeStretch As Boolean
        Get
            Return _UseTimeStretch
        End Get
        Set(value As Boolean)
            If _UseTimeStretch.Equals(value) Then Exit Property
            _UseTimeStretch = value
            NotifyPropertyChanged("UseTimeStretch")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _TimeStretchAllowed As Boolean = True
    ''' <summary>
    ''' TimeStretchAllowed starts True. Switching UseTimeStretch on without touching this value
    ''' therefore reports timeStretchAllowed as "True".
    ''' </summary>
    Property TimeStretchAllowed As Boolean
        Get
            Return _TimeStretchAllowed
        End Get
        Set(value As Boolean)
            If _TimeStretchAllowed.Equals(value) Then Exit Property
            _TimeStretchAllowed = value
            NotifyPropertyChanged("TimeStretchAllowed")
        End Set
    End Property
    Private _UseAlbumTitle As Boolean
    Property UseAlbumTitle As Boolean
        Get
            Return _UseAlbumTitle
        End Get
        Set(value As Boolean)
            If _UseAlbumTitle.Equals(value) Then Exit Property
            _UseAlbumTitle = value
            NotifyPropertyChanged("UseAlbumTitle")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _AlbumTitle As String
    Property AlbumTitle As String
        Get
            Return _AlbumTitle
        End Get
        Set(value As String)
            If _AlbumTitle IsNot Nothing Then
                If _AlbumTitle.Equals(value) Then Exit Property
            End If
            _AlbumTitle = value
            NotifyPropertyChanged("AlbumTitle")
        End Set
    End Property
    Private _UseFirstReleaseYear As Boolean
    Property UseFirstReleaseYear As Boolean
        Get
            Return _UseFirstReleaseYear
        End Get
        Set(value As Boolean)
            If _UseFirstReleaseYear.Equals(value) Then Exit Property
            _UseFirstReleaseYear = value
            NotifyPropertyChanged("UseFirstReleaseYear")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _FirstReleaseYear As Nullable(Of Int16)
    ''' <summary>
    ''' Int16 holds years up to 32767, and Nothing means no year. Only UseFirstReleaseYear decides
    ''' whether the year is reported.
    ''' </summary>
    Property FirstReleaseYear As Nullable(Of Int16)
        Get
            Return _FirstReleaseYear
        End Get
        Set(value As Nullable(Of Int16))
            ' Nullable equality treats Nothing as equal to Nothing, so clearing an already empty
            ' year raises nothing.
            If _FirstReleaseYear.Equals(value) Then Exit Property
            _FirstReleaseYear = value
            NotifyPropertyChanged("FirstReleaseYear")
        End Set
    End Property
    Private _UseOutCue As Boolean
    Property UseOutCue As Boolean
        Get
            Return _UseOutCue
        End Get
        Set(value As Boolean)
            If _UseOutCue.Equals(value) Then Exit Property
            _UseOutCue = value
            NotifyPropertyChanged("UseOutCue")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _OutCue As String
    Property OutCue As String
        Get
            Return _OutCue
        End Get
        Set(value As String)
            If _OutCue IsNot Nothing Then
                If _OutCue.Equals(value) Then Exit Property
            End If
            _OutCue = value
            NotifyPropertyChanged("OutCue")
        End Set
    End Property

    Private _UseStartDateTime As Boolean
    ''' <summary>
    ''' The start, end and delete dates each pair a Use flag, counted by HasAnyChanges, with a
    ''' nullable date. GetProps reports only that the flag is on, not the date.
    ''' </summary>
    Property UseStartDateTime As Boolean
        Get
            Return _UseStartDateTime
        End Get
        Set(value As Boolean)
            If _UseStartDateTime.Equals(value) Then Exit Property
            _UseStartDateTime = value
            NotifyPropertyChanged("UseStartDateTime")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _StartDateTime As Nullable(Of DateTime)
    Property StartDateTime As Nullable(Of DateTime)
        Get
            Return _StartDateTime
        End Get
        Set(value As Nullable(Of DateTime))
            ' While no date is stored, every assignment raises a change, even assigning Nothing.
            ' Once a date is stored, an equal date is ignored.
            If _StartDateTime.HasValue AndAlso _StartDateTime.Equals(value) Then Exit Property
            _StartDateTime = value
            NotifyPropertyChanged("StartDateTime")
        End Set
    End Property
    Private _UseEndDateTime As Boolean
    Property UseEndDateTime As Boolean
        Get
            Return _UseEndDateTime
        End Get
        Set(value As Boolean)
            If _UseEndDateTime.Equals(value) Then Exit Property
            _UseEndDateTime = value
            NotifyPropertyChanged("UseEndDateTime")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _EndDateTime As Nullable(Of DateTime)
    Property EndDateTime As Nullable(Of DateTime)
        Get
            Return _EndDateTime
        End Get
        Set(value As Nullable(Of DateTime))
            If _EndDateTime.HasValue AndAlso _EndDateTime.Equals(value) Then Exit Property
            _EndDateTime = value
            NotifyPropertyChanged("EndDateTime")
        End Set
    End Property
    Private _UseAdvertStartDateTime As Boolean
    ''' <summary>
    ''' The advert date flags raise only their own names. Neither HasAnyChanges nor GetProps reads
    ''' them.
    ''' </summary>
    Property UseAdvertStartDateTime As Boolean
        Get
            Return _UseAdvertStartDateTime
        End Get
        Set(value As Boolean)
            If _UseAdvertStartDateTime.Equals(value) Then Exit Property
            _UseAdvertStartDateTime = value
            NotifyPropertyChanged("UseAdvertStartDateTime")
        End Set
    End Property
    Private _AdvertStartDateTime As Nullable(Of DateTime)
    Property AdvertStartDateTime As Nullable(Of DateTime)
        Get
            Return _AdvertStartDateTime
        End Get
        Set(value As Nullable(Of DateTime))
            If _AdvertStartDateTime.HasValue AndAlso _AdvertStartDateTime.Equals(value) Then Exit Property
            _AdvertStartDateTime = value
            NotifyPropertyChanged("AdvertStartDateTime")
        End Set
    End Property
    Private _UseAdvertEndDateTime As Boolean
    Property UseAdvertEndDateTime As Boolean
        Get
            Return _UseAdvertEndDateTime
        End Get
        Set(value As Boolean)
            If _UseAdvertEndDateTime.Equals(value) Then Exit Property
            _UseAdvertEndDateTime = value
            NotifyPropertyChanged("UseAdvertEndDateTime")
        End Set
    End Property
    Private _AdvertEndDateTime As Nullable(Of DateTime)
    Property AdvertEndDateTime As Nullable(Of DateTime)
        Get
            Return _AdvertEndDateTime
        End Get
        Set(value As Nullable(Of DateTime))
            If _AdvertEndDateTime.HasValue AndAlso _AdvertEndDateTime.Equals(value) Then Exit Property
            _AdvertEndDateTime = value
            NotifyPropertyChanged("AdvertEndDateTime")
        End Set
    End Property
    Private _UseDeleteDateTime As Boolean
    ''' <summary>
    ''' The delete date counts towards HasAnyChanges like the start and end dates, and GetProps
    ''' reports it under deleteDate.
    ''' </summary>
    Property UseDeleteDateTime As Boolean
        Get
            Return _UseDeleteDateTime
        End Get
        Set(value As Boolean)
            If _UseDeleteDateTime.Equals(value) Then Exit Property
            _UseDeleteDateTime = value
            NotifyPropertyChanged("UseDeleteDateTime")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _DeleteDateTime As Nullable(Of DateTime)
    Property DeleteDateTime As Nullable(Of DateTime)
        Get
            Return _DeleteDateTime
        End Get
        Set(value As Nullable(Of DateTime))
            If _DeleteDateTime.HasValue AndAlso _DeleteDateTime.Equals(value) Then Exit Property
            _DeleteDateTime = value
            NotifyPropertyChanged("DeleteDateTime")
        End Set
    End Property
    ''' <summary>
    ''' This number goes into the zero "none" entries built into the cached lists, so it must be set
    ''' before any list is first read. Changing it later raises no event and does not alter lists
    ''' already built.
    ''' </summary>
    Private _AttributesStationId As Integer
    Property AttributesStationId As Integer
        Get
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            ' The value is stored without a comparison or event, so this setter never refreshes
            ' bindings on AttributesStationId. GetProps still writes it on every call.
            _AttributesStationId = value
        End Set
    End Property
    Private _AllStationAttributes As List(Of StationAttribute)
    Property AllStationAttributes As List(Of StationAttribute)
        Get
            Return _AllStationAttributes
        End Get
        Set(value As List(Of StationAttribute))
            ' The per-item-type lists below are cached on first read and are not cleared here. A
            ' new attribute list therefore only reaches item types whose lists have not yet been
            ' read.
            If _AllStationAttributes Is Nothing OrElse _AllStationAttributes.Equals(value) = False Then
                _AllStationAttributes = value
                NotifyPropertyChanged("AllStationAttributes")
                NotifyPropertyChanged("StationCategories")
                NotifyPropertyChanged("StationTypes")
                NotifyPropertyChanged("StationGenders")
                NotifyPropertyChanged("StationEras")
                NotifyPropertyChanged("StationTags")
            End If
        End Set
    End Property
    ''' <summary>
    ''' One category list is cached per item type. Entries are added by StationCategories and never
    ''' removed in this class, so each type's list is built at most once for the life of the
    ''' instance.
    ''' </summary>
    Private ReadOnly _CategoriesByItemType As New Dictionary(Of MyriadMediaEngineCore5.MediaItemTypes, ObservableCollection(Of StationAttribute))
    ''' <summary>
    ''' For the current item type, returns the station's categories with AttributeNumber above 0,
    ''' sorted by number, behind a zero entry for "none". Example: categories numbered 3, 1 and 2
    ''' give the list 0, 1, 2, 3. The list is built once per item type, and the same instance is
    ''' returned on every later read. Returns Nothing while AllStationAttributes is Nothing and
    ''' nothing is cached for the type.
    ''' </summary>
    ReadOnly Property StationCategories As ObservableCollection(Of StationAttribute)
        Get
            Dim _attributes = New ObservableCollection(Of StationAttribute)
            If _CategoriesByItemType.ContainsKey(ItemType) Then
                _attributes = _CategoriesByItemType(ItemType)
            Else
                ' Nothing is cached on this path. Once AllStationAttributes is assigned, the next
                ' read builds the list.
                If _AllStationAttributes Is Nothing Then Return Nothing
                ' Filtering out numbers of 0 and below leaves the inserted "none" entry as the
                ' only 0 in the list.
                Dim list = _AllStationAttributes.Where(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category AndAlso a.ItemType = ItemType AndAlso a.AttributeNumber > 0)
                ' OrderBy sorts by AttributeNumber ascending and keeps the source order for equal
                ' numbers.
                _attributes = New ObservableCollection(Of StationAttribute)(list.OrderBy(Function(a) a.AttributeNumber))
                ' The none entry takes AttributesStationId as it stands at this moment, together
                ' with the current ItemType and number 0.
                Dim ignoreAttribute As New StationAttribute(AttributesStationId, ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, 0, "<None/held>")
                _attributes.Insert(0, ignoreAttribute)
                ' The ContainsKey check above means Add never meets an existing key for this type.
                _CategoriesByItemType.Add(ItemType, _attributes)
            End If
            Return _attributes
        End Get
    End Property
    Private ReadOnly _TypesByItemType As New Dictionary(Of MyriadMediaEngineCore5.MediaItemTypes, ObservableCollection(Of StationAttribute))
    ''' <summary>
    ''' The list is built like StationCategories, but from Type attributes, and its zero entry is
    ''' labelled &lt;None&gt;. Example: types numbered 5 and 2 give the list 0, 2, 5.
    ''' </summary>
    ReadOnly Property StationTypes As ObservableCollection(Of StationAttribute)
        Get
            Dim _attributes = New ObservableCollection(Of StationAttribute)
            If _TypesByItemType.ContainsKey(ItemType) Then
                _attributes = _TypesByItemType(ItemType)
            Else
                If _AllStationAttributes Is Nothing Then Return Nothing
                Dim list = _AllStationAttributes.Where(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Type AndAlso a.ItemType = ItemType AndAlso a.AttributeNumber > 0)
                _attributes = New ObservableCollection(Of StationAttribute)(list.OrderBy(Function(a) a.AttributeNumber))
                Dim ignoreAttribute As New StationAttribute(AttributesStationId, ItemType, AttributeTypeInfo.AttributesTypeEnum.Type, 0, "<None>")
                _attributes.Insert(0, ignoreAttribute)
                _TypesByItemType.Add(ItemType, _attributes)
                ' Raised after the list is built, so a Type selection bound to this list is
                ' re-read against its entries.
                NotifyPropertyChanged("Type")
            End If
            Return _attributes
        End Get
    End Property
    Private ReadOnly _GendersByItemType As New Dictionary(Of MyriadMediaEngineCore5.MediaItemTypes, ObservableCollection(Of StationAttribute))
    ''' <summary>
    ''' The list is built like StationTypes, from Gender attributes. Gender is raised once the list
    ''' is first built.
    ''' </summary>
    ReadOnly Property StationGenders As ObservableCollection(Of StationAttribute)
        Get
            Dim _attributes = New ObservableCollection(Of StationAttribute)
            If _GendersByItemType.ContainsKey(ItemType) Then
                _attributes = _GendersByItemType(ItemType)
            Else
                If _AllStationAttributes Is Nothing Then Return Nothing
                Dim list = _AllStationAttributes.Where(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Gender AndAlso a.ItemType = ItemType AndAlso a.AttributeNumber > 0)
                _attributes = New ObservableCollection(Of StationAttribute)(list.OrderBy(Function(a) a.AttributeNumber))
                Dim ignoreAttribute As New StationAttribute(AttributesStationId, ItemType, AttributeTypeInfo.AttributesTypeEnum.Gender, 0, "<None>")
                _attributes.Insert(0, ignoreAttribute)
                _GendersByItemType.Add(ItemType, _attributes)
                NotifyPropertyChanged("Gender")
            End If
            Return _attributes
        End Get
    End Property
    Private ReadOnly _ErasByItemType As New Dictionary(Of MyriadMediaEngineCore5.MediaItemTypes, ObservableCollection(Of StationAttribute))
    ''' <summary>
    ''' The list is built like StationTypes, from Era attributes. Era is raised once the list is
    ''' first built.
    ''' </summary>
    ReadOnly Property StationEras As ObservableCollection(Of StationAttribute)
        Get
            Dim _attributes = New ObservableCollection(Of StationAttribute)
            If _ErasByItemType.ContainsKey(ItemType) Then
                _attributes = _ErasByItemType(ItemType)
            Else
                If _AllStationAttributes Is Nothing Then Return Nothing
                Dim list = _AllStationAttributes.Where(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Era AndAlso a.ItemType = ItemType AndAlso a.AttributeNumber > 0)
                _attributes = New ObservableCollection(Of StationAttribute)(list.OrderBy(Function(a) a.AttributeNumber))
                Dim ignoreAttribute As New StationAttribute(AttributesStationId, ItemType, AttributeTypeInfo.AttributesTypeEnum.Era, 0, "<None>")
                _attributes.Insert(0, ignoreAttribute)
                _ErasByItemType.Add(ItemType, _attributes)
                NotifyPropertyChanged("Era")
            End If
            Return _attributes
        End Get
    End Property
    ''' <summary>
    ''' One wrapped tag list is cached per item type. Selections live on the wrappers, so they
    ''' survive switching ItemType away and back. Example: tags selected under LibraryMusic are
    ''' still selected after changing to another type and returning.
    ''' </summary>
    Private ReadOnly _TagsByItemType As New Dictionary(Of MyriadMediaEngineCore5.MediaItemTypes, ObservableCollection(Of SelectableStationAttribute))
    ''' <summary>
    ''' Tags get no zero "none" entry. Each tag is wrapped so it can be selected on its own, and
    ''' selecting none means no tag.
    ''' </summary>
    ReadOnly Property StationTags As ObservableCollection(Of SelectableStationAttribute)
        Get
            Dim _attributes = New ObservableCollection(Of SelectableStationAttribute)
            If _TagsByItemType.ContainsKey(ItemType) Then
                _attributes = _TagsByItemType(ItemType)
            Else
                If _AllStationAttributes Is Nothing Then Return Nothing
                ' Only Tag attributes numbered above 0 for the current type are taken. No zero
                ' entry is inserted, so a type without tags gives an empty list.
                Dim list = _AllStationAttributes.Where(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Tag AndAlso a.ItemType = ItemType AndAlso a.AttributeNumber > 0)
                ' Each wrapper gets OnSelectedTagChangedFunction as its callback.
                _attributes = New ObservableCollection(Of SelectableStationAttribute)(list.OrderBy(Function(a) a.AttributeNumber).Select(
                Function(a) New SelectableStationAttribute(a, AddressOf OnSelectedTagChangedFunction)))
                _TagsByItemType.Add(ItemType, _attributes)
                ' Raised from inside this getter. A binding that re-reads the property finds the
                ' list cached, so the build runs only once per item type.
                NotifyPropertyChanged("StationTags")
            End If
            Return _attributes
        End Get
    End Property
    ''' <summary>
    ''' GetProps reads tag selection directly from StationTags, so this callback keeps no state.
    ''' </summary>
    Public Sub OnSelectedTagChangedFunction(sender As SelectableStationAttribute, newValue As Boolean)

    End Sub
    ''' <summary>
    ''' Builds the key/value pairs for the chosen changes. AttributesStationId is always added, so
    ''' the result is never empty. Only enabled fields add an entry, and each key appears at most
    ''' once, so Add never meets a duplicate key.
    ''' </summary>
    Public Function GetProps() As Dictionary(Of String, String)
        ' A new dictionary is built on each call, so callers receive their own instance. Keys are
        ' added in a fixed order.
        Dim dic As New Dictionary(Of String, String)
        dic.Add("AttributesStationId", CStr(AttributesStationId))
        If UseItemTitle = True Then dic.Add("itemTitle", CStr(UseItemTitle))
        If UseAddArtist = True Then dic.Add("firstArtist", CStr(UseAddArtist))
        If UseDescription = True Then dic.Add("description", CStr(UseDescription))
        If UseDisplayAs = True Then dic.Add("displayAs", CStr(UseDisplayAs))
        If UseDisplayBy = True Then dic.Add("displayBy", CStr(UseDisplayBy))
        ' ToString gives the enum name, such as "LibraryMusic".
        If UseItemType = True Then dic.Add("itemType", ItemType.ToString)
        ' Example: UseSetAsSweeper True with SetAsSweeper False adds setAsSweeper as "False".
        If UseSetAsSweeper = True Then dic.Add("setAsSweeper", CStr(SetAsSweeper))
        ' CStr on an enum gives its underlying number rather than its name, as for noteChangeType
        ' below.
        If UseEndingType = True Then dic.Add("ending", CStr(EndingType))
        ' This writes the TimeStretchAllowed value, so the entry can read "False" while
        ' UseTimeStretch is on.
        If UseTimeStretch = True Then dic.Add("timeStretchAllowed", CStr(TimeStretchAllowed))
        If UseAlbumTitle = True Then dic.Add("albumTitle", CStr(UseAlbumTitle))
        ' An empty FirstReleaseYear (the year is cleared) is listed as "".
        If UseFirstReleaseYear = True Then dic.Add("firstReleaseYear", FirstReleaseYear.ToString)
        If UseOutCue = True Then dic.Add("outCue", CStr(UseOutCue))
        If UseStartDateTime = True Then dic.Add("startDate", CStr(UseStartDateTime))
        If UseEndDateTime = True Then dic.Add("endDate", CStr(UseEndDateTime))
        If UseDeleteDateTime = True Then dic.Add("deleteDate", CStr(UseDeleteDateTime))
        ' AllowScheduling is written as its value, "True" or "False".
        If UseAllowScheduling = True Then dic.Add("AllowScheduling", CStr(AllowScheduling))
        ' The attribute entries write the stored AttributeNumber. Example: Category 3 gives "3"
        ' and the none entry gives "0". A -1 still stored while the flag is on gives "-1".
        If UseCategory = True Then dic.Add("Category", CStr(Category))
        If UseSecondaryCategory = True Then dic.Add("SecondaryCategory", CStr(SecondaryCategory))
        If UseType = True Then dic.Add("Type", CStr(Type))
        If UseGender = True Then dic.Add("Gender", CStr(Gender))
        If UseEra = True Then dic.Add("Era", CStr(Era))
        ' Reports how many tags of the current item type are selected, not which ones. Example:
        ' three selected tags give "3". No tag entries are added when the tag list is Nothing.
        If TagsMode <> TagsModeEnum.None AndAlso StationTags IsNot Nothing Then
            ' TagsMode.ToString gives the name, "Add" or "Remove", unlike the numbers written for
            ' ending and noteChangeType.
            dic.Add("TagsMode", TagsMode.ToString)
            dic.Add("Tags", CStr(StationTags.Where(Function(t) t.IsSelected = True).Count))
        End If
        If UseCRTitle = True Then dic.Add("copyrightTitle", CStr(UseCRTitle))
        If UseCRPerformer = True Then dic.Add("copyrightPerformer", CStr(UseCRPerformer))
        If UseCRRecordingNumber = True Then dic.Add("copyrightRecordingNumber", CStr(UseCRRecordingNumber))
        If UseCRRecordLabel = True Then dic.Add("copyrightRecordLabel", CStr(UseCRRecordLabel))
        If UseCRComposer = True Then dic.Add("copyrightComposer", CStr(UseCRComposer))
        If UseCRPublisher = True Then dic.Add("copyrightPublisher", CStr(UseCRPublisher))
        If UseCRPRS = True Then dic.Add("copyrightPRS", CStr(UseCRPRS))
        If UseCRCustom1 = True Then dic.Add("copyrightCustom1", CStr(UseCRCustom1))
        If UseCRCustom2 = True Then dic.Add("copyrightCustom2", CStr(UseCRCustom2))
        If UseCRCustom3 = True Then dic.Add("copyrightCustom3", CStr(UseCRCustom3))
        If UseCRCustom4 = True Then dic.Add("copyrightCustom4", CStr(UseCRCustom4))
        If UseCRISRC = True Then dic.Add("copyrightISRC", CStr(UseCRISRC))
        If UseCRLicense = True Then dic.Add("copyrightLicense", CStr(UseCRLicense))
        If UseCRLyricist = True Then dic.Add("copyrightLyricist", CStr(UseCRLyricist))
        If UseCRPromoter = True Then dic.Add("copyrightPromoter", CStr(UseCRPromoter))
        If UseCRAddress = True Then dic.Add("copyrightAddress", CStr(UseCRAddress))
        If Copyright.HasMusicDurationOverride = True Then dic.Add("copyrightMusicDurationOverride", CStr(Copyright.HasMusicDurationOverride))
        If Copyright.HasTotalDurationOverride = True Then dic.Add("copyrightTotalDurationOverride", CStr(Copyright.HasTotalDurationOverride))
        ' 0 is KeepExisting. The value written is the enum number, so Add gives "2" and PurgeAll
        ' gives "1".
        If NoteChangeType <> 0 Then dic.Add("noteChangeType", CStr(NoteChangeType))
        Return dic
    End Function

    ''' <summary>
    ''' CustomFields starts as an empty list. HasAnyChanges counts its entries whose IsEnabled is
    ''' on.
    ''' </summary>
    Private WithEvents _CustomFields As List(Of MassChangeCustomField) = New List(Of MassChangeCustomField)
    Property CustomFields As List(Of MassChangeCustomField)
        Get
            Return _CustomFields
        End Get
        Set(value As List(Of MassChangeCustomField))
            ' The list is compared by reference, so assigning the same instance raises nothing.
            ' Adding items to it raises nothing either, since List has no change events.
            If _CustomFields Is Nothing OrElse _CustomFields.Equals(value) = False Then
                _CustomFields = value
                NotifyPropertyChanged("CustomFields")
            End If
        End Set
    End Property
    Private _CustomColours As Boolean
    ''' <summary>
    ''' This is the colour flag that HasAnyChanges reads.
    ''' </summary>
    Property CustomColours As Boolean
        Get
            Return _CustomColours
        End Get
        Set(value As Boolean)
            If _CustomColours.Equals(value) Then Exit Property
            _CustomColours = value
            ' Switching custom colours off also clears UseCustomColours, so the colour getters
            ' fall back to the defaults.
            If _CustomColours = False Then
                UseCustomColours = False
            End If
            NotifyPropertyChanged("CustomColours")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    Private _UseCustomColours As Boolean
    ''' <summary>
    ''' This flag decides whether TextColor and BackColor return the chosen colours or the defaults.
    ''' Choosing a non-default colour switches it on, and turning CustomColours off switches it off.
    ''' </summary>
    Property UseCustomColours As Boolean
        Get
            Return _UseCustomColours
        End Get
        Set(value As Boolean)
            If _UseCustomColours.Equals(value) Then Exit Property
            _UseCustomColours = value
            NotifyPropertyChanged("UseCustomColours")
            NotifyPropertyChanged("HasAnyChanges")
        End Set
    End Property
    ''' <summary>
    ''' Starts at the default colour, so custom colours stay off until a different colour is chosen.
    ''' </summary>
    Private _TextColor As Windows.Media.Color = MediaItem.DefaultTextColor
    ''' <summary>
    ''' Example: with UseCustomColours off and red stored, the getter returns DefaultTextColor.
    ''' Assigning red again then does nothing, because it equals the stored value, so the flag stays
    ''' off until UseCustomColours is set directly.
    ''' </summary>
    Property TextColor As Windows.Media.Color
        Get
            ' The chosen colour is kept while custom colours are off, so switching them back on
            ' restores it.
            If _UseCustomColours = True Then
                Return _TextColor
            Else
                Return MyriadMediaEngineCore5.MediaItem.DefaultTextColor
            End If
        End Get
        Set(value As Windows.Media.Color)
            ' The new value is compared with the stored colour, not with the default the getter
            ' may be returning.
            If _TextColor <> value Then
                _TextColor = value
                ' Choosing a non-default colour switches custom colours on. Choosing the default
                ' again leaves them on.
                If _TextColor <> MyriadMediaEngineCore5.MediaItem.DefaultTextColor Then
                    ' Only UseCustomColours is set here. CustomColours, which HasAnyChanges reads,
                    ' is left as it is.
                    UseCustomColours = True
                End If
                NotifyPropertyChanged("TextColor")
            End If
        End Set
    End Property
    Private _BackColor As Windows.Media.Color = MediaItem.DefaultBackColor
    ''' <summary>
    ''' BackColor follows the same rules as TextColor, measured against DefaultBackColor.
    ''' </summary>
    Property BackColor As Windows.Media.Color
        Get
            If _UseCustomColours = True Then
                Return _BackColor
            Else
                Return MyriadMediaEngineCore5.MediaItem.DefaultBackColor
            End If
        End Get
        Set(value As Windows.Media.Color)
            If _BackColor <> value Then
                _BackColor = value
                If _BackColor <> MyriadMediaEngineCore5.MediaItem.DefaultBackColor Then
                    UseCustomColours = True
                End If
                NotifyPropertyChanged("BackColor")
            End If
        End Set
    End Property
    ''' <summary>
    ''' None leaves tags untouched. With None, GetProps writes no tag entries; turning UseItemType
    ''' off resets TagsMode to None.
    ''' </summary>
    Enum TagsModeEnum
        ''' <summary>
        ''' None is 0, the value a new instance starts with.
        ''' </summary>
        None = 0
        Add = 1
        Remove = 2
    End Enum
    ''' <summary>
    ''' GetProps compares NoteChangeType with 0 and writes its number, so these values must keep
    ''' their numbers.
    ''' </summary>
    Enum ChangeNoteTypeEnum
        KeepExisting = 0
        PurgeAll = 1
        Add = 2
    End Enum
    ''' <summary>
    ''' Append, with number 0, is the value AddArtistType starts at.
    ''' </summary>
    Enum AddArtistTypeEnum
        Append = 0
        ReplaceAll = 1
    End Enum
End Class
