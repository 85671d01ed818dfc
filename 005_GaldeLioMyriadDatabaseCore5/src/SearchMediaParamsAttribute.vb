' Holds the settings for a media search filtered by station attributes, per media item type, and
' raises change notifications so a bound view can follow edits. AllAttributes is the source list;
' the SONG, LINK, ADVERT and MONITOR list properties build a filtered list from it on first read,
' cache it per type and, on that first build, also seed the matching selection collection with a
' default entry. Each of these types also has a single integer attribute and a collection of
' selected attributes; GetSelectedAttribute and GetSelectedAttributes map a media type onto them,
' and ClearAllSelections resets them. AllAttributes has to be set before the first list read,
' because a built list is kept in the cache and this class has no way to rebuild it.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5

Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Imports System.ComponentModel

Public Class SearchMediaParamsAttribute


    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Notify Property Changed event
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handles the notification of a property change
    ''' </summary>
    ''' <param name="propName"></param>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)

        ' Sends Me as the sender; if no handler is attached, RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

    End Sub

    Private _AttributeDescription As String

    ''' <summary>
    ''' Attribute Name 
    ''' </summary>
    Public Property AttributeDescription As String
        Get
            Return _AttributeDescription
        End Get
        Set(value As String)
            ' While the field is still Nothing, any assignment stores the value and notifies, even
            ' Nothing to Nothing. String.Equals is ordinal and case-sensitive, so a change that
            ' only alters case still notifies.
            If (_AttributeDescription Is Nothing OrElse (Not _AttributeDescription.Equals(value))) Then
                _AttributeDescription = value
                NotifyPropertyChanged(NameOf(AttributeDescription))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Station Attributes
    ''' </summary>
    Public AllAttributes As List(Of StationAttribute)

    ''' <summary>
    ''' List by Item Types
    ''' </summary>
    Private _AttributesByItemType As Dictionary(Of MyriadMediaEngineCore5.MediaItemTypes, List(Of StationAttribute))

    ''' <summary>
    ''' Builds or reuses the attribute list for one media type. A cached list is returned as the
    ''' same instance, so a caller who edits it changes what later reads see, and the seeding of the
    ''' selection below runs only on the first build.
    ''' </summary>
    Private Function GetAttributesByItemType(ByVal itemType As MediaItemTypes) As List(Of StationAttribute)

        If _AttributesByItemType Is Nothing Then
            _AttributesByItemType = New Dictionary(Of MyriadMediaEngineCore5.MediaItemTypes, List(Of StationAttribute))
        End If

        ' A type that is already cached skips the filter and the default selection, even if
        ' AllAttributes has been replaced since.
        If _AttributesByItemType.ContainsKey(itemType) Then
            Return _AttributesByItemType(itemType)
        End If

        ' Nothing is cached in this case, so a later read after AllAttributes is set still builds
        ' the list.
        If AllAttributes Is Nothing Then Return Nothing

        ' Example: an AllAttributes list with song numbers 3, 1 and 0 plus a link numbered 2 gives
        ' [1, 3] for SONG. Numbers of 0 or less are dropped because slot 0 is kept for the
        ' placeholder below.
        Dim filtered = New List(Of StationAttribute)(AllAttributes.Where(Function(a As StationAttribute) a.ItemType = itemType AndAlso a.AttributeNumber > 0).OrderBy(Function(a As StationAttribute) a.AttributeNumber))

        ' This synthetic "<None>" entry with number 0 always sits at index 0, so a built list is
        ' never empty.
        Dim zeroAttribute As New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.None, 0, "<None>")
        filtered.Insert(0, zeroAttribute)

        _AttributesByItemType.Add(itemType, filtered)

        ' Initialise the selections collection.
        ' This is a necessary hack because IgnoreDataMember causes no object to be created when deserialising.
        ' Therefore we need to do it here because this getter will be used before the setter.
        Select Case itemType
            Case MediaItemTypes.SONG
                ' Index Math.Min(Count, 2) - 1 picks the first real attribute when one exists: for
                ' [None, 1, 3] the count is 3, so index 1 gives attribute 1. If only None exists,
                ' the count is 1, so index 0 gives None. The assignment goes through the setter,
                ' which empties any collection already held before it is replaced.
                SelectedSongAttributes = New ObservableCollection(Of StationAttribute) From {filtered(Math.Min(filtered.Count, 2) - 1)}

            Case MediaItemTypes.LINK
                SelectedLinkAttributes = New ObservableCollection(Of StationAttribute) From {filtered(Math.Min(filtered.Count, 2) - 1)}

            Case MediaItemTypes.ADVERT
                SelectedAdvertAttributes = New ObservableCollection(Of StationAttribute) From {filtered(Math.Min(filtered.Count, 2) - 1)}

            Case MediaItemTypes.MONITOR
                SelectedNewsMediaAttributes = New ObservableCollection(Of StationAttribute) From {filtered(Math.Min(filtered.Count, 2) - 1)}

            ' NOTATION and USER have no selection collection; their lists are still cached and
            ' returned.
            Case MediaItemTypes.NOTATION

            Case MediaItemTypes.USER

        End Select

        Return filtered

    End Function

    ''' <summary>
    ''' Computed from AllAttributes and marked to be skipped by data-contract serialization. Every
    ''' read goes through the per-type cache.
    ''' </summary>
    <System.Runtime.Serialization.IgnoreDataMember>
    Public ReadOnly Property SongAttributes As List(Of StationAttribute)
        Get
            Return GetAttributesByItemType(MediaItemTypes.SONG)
        End Get
    End Property

    <System.Runtime.Serialization.IgnoreDataMember>
    Public ReadOnly Property LinkAttributes As List(Of StationAttribute)
        Get
            Return GetAttributesByItemType(MediaItemTypes.LINK)
        End Get
    End Property

    <System.Runtime.Serialization.IgnoreDataMember>
    Public ReadOnly Property AdvertAttributes As List(Of StationAttribute)
        Get
            Return GetAttributesByItemType(MediaItemTypes.ADVERT)
        End Get
    End Property

    <System.Runtime.Serialization.IgnoreDataMember>
    Public ReadOnly Property NewsMediaAttributes As List(Of StationAttribute)
        Get
            Return GetAttributesByItemType(MediaItemTypes.MONITOR)
        End Get
    End Property

    Private _UseAttribute As Boolean

    ''' <summary>
    ''' Whether attribute should be used.
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property UseAttribute As Boolean
        Get
            Return _UseAttribute
        End Get
        Set(value As Boolean)
            If Not _UseAttribute.Equals(value) Then
                _UseAttribute = value
                NotifyPropertyChanged(NameOf(UseAttribute))
            End If
        End Set
    End Property

    ''' <summary>
    ''' A single attribute number kept apart from SelectedSongAttributes; nothing in this class
    ''' keeps the two in step.
    ''' </summary>
    Private _SongAttribute As Integer

    ''' <summary>
    ''' Attribute to be used for search (single item for most media)
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property SongAttribute As Integer
        Get
            Return _SongAttribute
        End Get
        Set(value As Integer)
            If Not _SongAttribute.Equals(value) Then
                _SongAttribute = value
                NotifyPropertyChanged(NameOf(SongAttribute))
            End If
        End Set
    End Property

    Private _SelectedSongAttributes As ObservableCollection(Of StationAttribute)

    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property SelectedSongAttributes As ObservableCollection(Of StationAttribute)
        Get
            ' Created on demand, so callers never get Nothing. Creating it raises no notification.
            If _SelectedSongAttributes Is Nothing Then
                _SelectedSongAttributes = New ObservableCollection(Of StationAttribute)
            End If
            Return _SelectedSongAttributes
        End Get
        Set(value As ObservableCollection(Of StationAttribute))
            ' ObservableCollection keeps reference equality, so assigning the same instance does
            ' nothing. Any other instance, including Nothing, first empties the old collection, so
            ' every holder of the old instance sees it emptied. After Nothing is assigned, the
            ' next read creates a fresh empty collection.
            If (_SelectedSongAttributes Is Nothing OrElse (Not _SelectedSongAttributes.Equals(value))) Then
                _SelectedSongAttributes?.Clear()
                _SelectedSongAttributes = value
                NotifyPropertyChanged(NameOf(SelectedSongAttributes))
            End If
        End Set
    End Property

    Private _LinkAttribute As Integer

    ''' <summary>
    ''' Same pattern as SongAttribute, for LINK.
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property LinkAttribute As Integer
        Get
            Return _LinkAttribute
        End Get
        Set(value As Integer)
            If Not _LinkAttribute.Equals(value) Then
                _LinkAttribute = value
                NotifyPropertyChanged(NameOf(LinkAttribute))
            End If
        End Set
    End Property

    Private _SelectedLinkAttributes As ObservableCollection(Of StationAttribute)

    ''' <summary>
    ''' Same lazy-create and clear-on-replace behaviour as SelectedSongAttributes, for LINK.
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property SelectedLinkAttributes As ObservableCollection(Of StationAttribute)
        Get
            If _SelectedLinkAttributes Is Nothing Then
                _SelectedLinkAttributes = New ObservableCollection(Of StationAttribute)
            End If
            Return _SelectedLinkAttributes
        End Get
        Set(value As ObservableCollection(Of StationAttribute))
            If (_SelectedLinkAttributes Is Nothing OrElse (Not _SelectedLinkAttributes.Equals(value))) Then
                _SelectedLinkAttributes?.Clear()
                _SelectedLinkAttributes = value
                NotifyPropertyChanged(NameOf(SelectedLinkAttributes))
            End If
        End Set
    End Property

    Private _AdvertAttribute As Integer

    ''' <summary>
    ''' Same pattern as SongAttribute, for ADVERT.
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property AdvertAttribute As Integer
        Get
            Return _AdvertAttribute
        End Get
        Set(value As Integer)
            If Not _AdvertAttribute.Equals(value) Then
                _AdvertAttribute = value
                NotifyPropertyChanged(NameOf(AdvertAttribute))
            End If
        End Set
    End Property

    Private _SelectedAdvertAttributes As ObservableCollection(Of StationAttribute)

    ''' <summary>
    ''' Same behaviour as SelectedSongAttributes, for ADVERT.
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property SelectedAdvertAttributes As ObservableCollection(Of StationAttribute)
        Get
            If _SelectedAdvertAttributes Is Nothing Then
                _SelectedAdvertAttributes = New ObservableCollection(Of StationAttribute)
            End If
            Return _SelectedAdvertAttributes
        End Get
        Set(value As ObservableCollection(Of StationAttribute))
            If (_SelectedAdvertAttributes Is Nothing OrElse (Not _SelectedAdvertAttributes.Equals(value))) Then
                _SelectedAdvertAttributes?.Clear()
                _SelectedAdvertAttributes = value
                NotifyPropertyChanged(NameOf(SelectedAdvertAttributes))
            End If
        End Set
    End Property

    Private _NewsMediaAttribute As Integer

    ''' <summary>
    ''' Same pattern as SongAttribute; the MONITOR type maps to it.
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property NewsMediaAttribute As Integer
        Get
            Return _NewsMediaAttribute
        End Get
        Set(value As Integer)
            If Not _NewsMediaAttribute.Equals(value) Then
                _NewsMediaAttribute = value
                NotifyPropertyChanged(NameOf(NewsMediaAttribute))
            End If
        End Set
    End Property

    Private _SelectedNewsMediaAttributes As ObservableCollection(Of StationAttribute)

    ''' <summary>
    ''' Same behaviour as SelectedSongAttributes; filled for the MONITOR type.
    ''' </summary>
    <DataMemberAttribute(EmitDefaultValue:=False)>
    Public Property SelectedNewsMediaAttributes As ObservableCollection(Of StationAttribute)
        Get
            If _SelectedNewsMediaAttributes Is Nothing Then
                _SelectedNewsMediaAttributes = New ObservableCollection(Of StationAttribute)
            End If
            Return _SelectedNewsMediaAttributes
        End Get
        Set(value As ObservableCollection(Of StationAttribute))
            If (_SelectedNewsMediaAttributes Is Nothing OrElse (Not _SelectedNewsMediaAttributes.Equals(value))) Then
                _SelectedNewsMediaAttributes?.Clear()
                _SelectedNewsMediaAttributes = value
                NotifyPropertyChanged(NameOf(SelectedNewsMediaAttributes))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the attribute numbers of the current selection for a type. Example: a selection of
    ''' [None, attribute 3] gives {0, 3}, so a caller sees 0 when the placeholder is chosen. Reads
    ''' go through the getters, so the result is never Nothing.
    ''' </summary>
    Public Function GetSelectedAttributes(ByVal itemType As MediaItemTypes) As List(Of Integer)

        Select Case itemType

            Case MediaItemTypes.SONG
                Return SelectedSongAttributes.Select(Function(a As StationAttribute) a.AttributeNumber).ToList()

            Case MediaItemTypes.LINK
                Return SelectedLinkAttributes.Select(Function(a As StationAttribute) a.AttributeNumber).ToList()

            Case MediaItemTypes.ADVERT
                Return SelectedAdvertAttributes.Select(Function(a As StationAttribute) a.AttributeNumber).ToList()

            Case MediaItemTypes.MONITOR
                Return SelectedNewsMediaAttributes.Select(Function(a As StationAttribute) a.AttributeNumber).ToList()

        End Select

        ' NOTATION, USER and any other type get a new empty list.
        Return New List(Of Integer)

    End Function

    ''' <summary>
    ''' Returns the single integer attribute for the four mapped types and 0 for all the others,
    ''' which is the same number the None placeholder carries.
    ''' </summary>
    Public Function GetSelectedAttribute(ByVal itemType As MediaItemTypes) As Integer

        Select Case itemType

            Case MediaItemTypes.SONG
                Return SongAttribute

            Case MediaItemTypes.LINK
                Return LinkAttribute

            Case MediaItemTypes.ADVERT
                Return AdvertAttribute

            Case MediaItemTypes.MONITOR
                Return NewsMediaAttribute

        End Select

        Return 0

    End Function

    ''' <summary>
    ''' Resets UseAttribute and restores each selection collection to its default entry.
    ''' SongAttribute, LinkAttribute, AdvertAttribute and NewsMediaAttribute are left unchanged.
    ''' </summary>
    Public Sub ClearAllSelections()

        UseAttribute = False

        ' The existing collection is emptied first. If the list for this type was never built, the
        ' emptied instance stays in place with no default.
        _SelectedSongAttributes?.Clear()
        ' The Any check protects the index: an empty list would give Math.Min(0, 2) - 1 = -1. The
        ' assignment below puts in a new instance, so a bound view receives a property change and
        ' not just a cleared collection.
        If _AttributesByItemType IsNot Nothing AndAlso _AttributesByItemType.ContainsKey(MediaItemTypes.SONG) AndAlso _AttributesByItemType(MediaItemTypes.SONG) IsNot Nothing AndAlso _AttributesByItemType(MediaItemTypes.SONG).Any Then
            SelectedSongAttributes = New ObservableCollection(Of StationAttribute) From {_AttributesByItemType(MediaItemTypes.SONG)(Math.Min(_AttributesByItemType(MediaItemTypes.SONG).Count, 2) - 1)}
        End If

        ' Same reset for LINK.
        _SelectedLinkAttributes?.Clear()
        If _AttributesByItemType IsNot Nothing AndAlso _AttributesByItemType.ContainsKey(MediaItemTypes.LINK) AndAlso _AttributesByItemType(MediaItemTypes.LINK) IsNot Nothing AndAlso _AttributesByItemType(MediaItemTypes.LINK).Any Then
            SelectedLinkAttributes = New ObservableCollection(Of StationAttribute) From {_AttributesByItemType(MediaItemTypes.LINK)(Math.Min(_AttributesByItemType(MediaItemTypes.LINK).Count, 2) - 1)}
        End If

        ' Same reset for ADVERT.
        _SelectedAdvertAttributes?.Clear()
        If _AttributesByItemType IsNot Nothing AndAlso _AttributesByItemType.ContainsKey(MediaItemTypes.ADVERT) AndAlso _AttributesByItemType(MediaItemTypes.ADVERT) IsNot Nothing AndAlso _AttributesByItemType(MediaItemTypes.ADVERT).Any Then
            SelectedAdvertAttributes = New ObservableCollection(Of StationAttribute) From {_AttributesByItemType(MediaItemTypes.ADVERT)(Math.Min(_AttributesByItemType(MediaItemTypes.ADVERT).Count, 2) - 1)}
        End If

        ' Same reset for the MONITOR type.
        _SelectedNewsMediaAttributes?.Clear()
        If _AttributesByItemType IsNot Nothing AndAlso _AttributesByItemType.ContainsKey(MediaItemTypes.MONITOR) AndAlso _AttributesByItemType(MediaItemTypes.MONITOR) IsNot Nothing AndAlso _AttributesByItemType(MediaItemTypes.MONITOR).Any Then
            SelectedNewsMediaAttributes = New ObservableCollection(Of StationAttribute) From {_AttributesByItemType(MediaItemTypes.MONITOR)(Math.Min(_AttributesByItemType(MediaItemTypes.MONITOR).Count, 2) - 1)}
        End If

    End Sub

End Class
