#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer On

#End Region

#Region " Imports "

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Windows.Media
Imports GaldeLio.Common5

#End Region


Partial Public Class MediaItem
    Implements INotifyPropertyChanged

#Region " Private Fields "

#End Region

#Region " Properties "

    ''' <summary>
    ''' Re-raises each change to the loop collection as LoopsPropertyChanged, passing the
    ''' collection's own sender and arguments.
    ''' </summary>
    Private Sub _Loops_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _Loops.CollectionChanged

        ' HasLoops avoids the use of Loops.Count > 0 in code, so it is refreshed with the collection.
        RaiseEvent LoopsPropertyChanged(sender, e)
        NotifyPropertyChanged(NameOf(HasLoops))

    End Sub

    Public Property UseCustomColors As Boolean
        Get
            Return _UseCustomColors
        End Get
        Set(value As Boolean)
            ' Only a real change notifies, and it also notifies both effective colours, because
            ' their getters read this flag.
            If Not _UseCustomColors.Equals(value) Then

                _UseCustomColors = value

                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(EffectiveTextColor))
                NotifyPropertyChanged(NameOf(EffectiveBackColor))

            End If
        End Set
    End Property

    Public Property TextColor As Color
        Get

            ' Returns the same value as EffectiveTextColor: the stored colour only while custom
            ' colours are on.
            Return If(_UseCustomColors, _TextColor, DefaultTextColor)

        End Get
        Set(value As Color)

            ' Compares against the stored field, not the getter, so a stored colour is detected
            ' even while custom colours are off.
            If _TextColor = value Then Return

            _TextColor = value

            ' Setting a colour other than the default turns custom colours on. Setting it back to
            ' the default leaves UseCustomColors unchanged.
            If _TextColor <> DefaultTextColor Then UseCustomColors = True

            NotifyPropertyChanged()
            NotifyPropertyChanged(NameOf(EffectiveTextColor))

        End Set
    End Property

    <DataMember(Name:="TextColor", EmitDefaultValue:=False)>
    Private Property TextColorSerializer As String
        Get
            ' Returning Nothing for a default colour lets `EmitDefaultValue:=False` drop the
            ' member from the output.
            If Not ShouldSerializeTextColor() Then Return Nothing

            'xml color style that supports opacity and colour names as well
            Return _TextColor.ToString(System.Globalization.CultureInfo.InvariantCulture)

        End Get
        Set(value As String)

            Try
                ' Goes through the TextColor setter, so a loaded non-default colour also turns
                ' UseCustomColors on.
                Dim convertedColor = ColorConverter.ConvertFromString(value)
                TextColor = If(convertedColor Is Nothing, Nothing, DirectCast(convertedColor, Color))
            Catch ex As Exception
                'If the stored value cannot be converted to a color, ignore it.
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Returns a value that indicates whether the TextColor property is different from the DefaultTextColor.
    ''' </summary>
    ''' <returns></returns>
    Public Function ShouldSerializeTextColor() As Boolean

        ' Compares the stored field, so the colour is written even while custom colours are off,
        ' as long as it differs from the default.
        Return _TextColor <> DefaultTextColor

    End Function

    ''' <summary>
    ''' Unlike TextColor, this is read-only, and UseCustomColors and TextColor raise notifications
    ''' for it.
    ''' </summary>
    Public ReadOnly Property EffectiveTextColor As Color
        Get

            If _UseCustomColors Then
                Return _TextColor
            Else
                Return DefaultTextColor
            End If

        End Get
    End Property


    Public Property BackColor As Color
        Get

            ' Same rule as TextColor: the stored back colour is returned only while custom colours
            ' are on.
            Return If(_UseCustomColors, _BackColor, DefaultBackColor)

        End Get
        Set(value As Color)

            If _BackColor = value Then Return

            _BackColor = value
            ' As with TextColor, a non-default colour turns custom colours on, and a default one
            ' never turns them off.
            If _BackColor <> DefaultBackColor Then UseCustomColors = True

            NotifyPropertyChanged()
            NotifyPropertyChanged(NameOf(EffectiveBackColor))

        End Set
    End Property

    <DataMember(Name:="BackColor", EmitDefaultValue:=False)>
    Private Property BackColorSerializer As String
        Get
            If Not ShouldSerializeBackColor() Then Return Nothing

            ' Written with the invariant culture so the text reads back the same on any machine.
            Return _BackColor.ToString(System.Globalization.CultureInfo.InvariantCulture)

        End Get
        Set(value As String)

            Try
                Dim convertedColor = ColorConverter.ConvertFromString(value)
                ' Any text that the converter rejects throws and is swallowed, leaving the current
                ' BackColor in place.
                BackColor = If(convertedColor Is Nothing, Nothing, DirectCast(convertedColor, Color))
            Catch ex As Exception
                'If the stored value cannot be converted to a color, ignore it.
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Returns a value that indicates whether the BackColor property is different from the DefaultBackColor.
    ''' </summary>
    ''' <returns></returns>
    Public Function ShouldSerializeBackColor() As Boolean

        ' True whenever the stored back colour differs from the default, whatever UseCustomColors
        ' holds.
        Return _BackColor <> DefaultBackColor

    End Function

    ''' <summary>
    ''' Bound-friendly colour that follows UseCustomColors; BackColor and UseCustomColors notify it
    ''' when they change.
    ''' </summary>
    Public ReadOnly Property EffectiveBackColor As Color
        Get

            If _UseCustomColors Then
                Return _BackColor
            Else
                Return DefaultBackColor
            End If

        End Get
    End Property

    ''' <summary>
    '''     Represents a custom/software defined command (not a typical audio media file).
    ''' </summary>
    ''' <returns></returns>
    <DataMember(EmitDefaultValue:=False)>
    Public Property CommandText As String
        Get
            Return _CommandText
        End Get
        Set(value As String)

            ' When the field is Nothing, any assignment notifies, including assigning Nothing
            ' again.
            If _CommandText IsNot Nothing AndAlso _CommandText.Equals(value) Then Return

            _CommandText = value
            NotifyPropertyChanged()

        End Set
    End Property

    ''' <summary>
    ''' Runs for every add, remove or reset on the related list. It refreshes the timing this item
    ''' takes from its children.
    ''' </summary>
    Private Sub _RelatedMediaItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _RelatedMediaItems.CollectionChanged

        NotifyPropertyChanged(NameOf(RelatedMediaItems))

        UpdateTimingFromRelated()

        ' EffectiveContentType is re-announced only when added items include the first item, or
        ' the first item is Nothing.
        If e.NewItems IsNot Nothing AndAlso (_RelatedMediaItems.First Is Nothing OrElse e.NewItems.Contains(_RelatedMediaItems.First)) Then
            NotifyPropertyChanged(NameOf(EffectiveContentType))
        End If

    End Sub

    Public Property RelatedMediaItems As MediaItems
        Get
            ' Created on first read, so callers always get a list. Reading this property turns a
            ' missing list into an empty one.
            If _RelatedMediaItems Is Nothing Then _RelatedMediaItems = New MediaItems
            Return _RelatedMediaItems
        End Get
        Set(value As MediaItems)

            If (_RelatedMediaItems IsNot Nothing AndAlso _RelatedMediaItems.Equals(value)) Then Return

            ' Assigning the field rewires the Handles clause to the new list, so later changes to
            ' it still update timing.
            _RelatedMediaItems = value
            NotifyPropertyChanged()

        End Set
    End Property

    <DataMember(Name:="RelatedMediaItems", EmitDefaultValue:=False, Order:=15)>
    Private Property RelatedMediaItemsSerializer As MediaItems
        Get
            ' An empty list is reported as Nothing so the serializer omits it, just as it omits a
            ' missing list.
            If _RelatedMediaItems Is Nothing OrElse _RelatedMediaItems.Count = 0 Then Return Nothing

            Return _RelatedMediaItems
        End Get
        Set(value As MediaItems)
            ' Writes the field without notifying. The field still hooks collection events, so the
            ' serializer's later item adds run the change handler.
            _RelatedMediaItems = value
        End Set
    End Property

    ''' <summary>
    ''' Signals to serializer whether the RelatedMediaItems should be serialized, returns False if the reference object does not exist or has no items.
    ''' </summary>
    ''' <returns></returns>
    Public Function ShouldSerializeRelatedMediaItems() As Boolean
        ' Same test as the serializer getter: False when the list is missing or empty.
        Return If(_RelatedMediaItems Is Nothing OrElse _RelatedMediaItems.Count = 0, False, True)
    End Function

    ''' <summary>
    ''' Builds a nested text form of the item tree. For example, children 5 (no children) and 7
    ''' (children 8, 9) give "(List 5,7 (List 8,9))". Trim removes the trailing space after an id
    ''' with no children.
    ''' </summary>
    Public Function GetRelatedMediaItemsIds() As String

        If _RelatedMediaItems Is Nothing OrElse _RelatedMediaItems.Count = 0 Then Return ""

        'pseudo list format for recursive embedded lists within lists
        Return "(List " + String.Join(",", _RelatedMediaItems.Select(Function(r) String.Format("{0} {1}", r.MediaId.ToString, r.GetRelatedMediaItemsIds).Trim).ToArray) + ")"

    End Function

    ''' <summary>
    ''' Order 16 puts this after the related list (Order 15) in serialized output. The index picks
    ''' the starting child of a rotating list.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False, Order:=16)>
    Public Property SelectedRelatedMediaItemIndex As Integer
        Get
            Return _SelectedRelatedMediaItemIndex
        End Get
        Set(value As Integer)

            If Not _SelectedRelatedMediaItemIndex.Equals(value) Then

                _SelectedRelatedMediaItemIndex = value

                ' Timing is recomputed because, for a rotating list, this index decides which
                ' child becomes the first item to play.
                UpdateTimingFromRelated()

                NotifyPropertyChanged()

            End If

        End Set
    End Property

    ''' <summary>
    ''' Uses the RelatedMediaItems property to update the timing of this item from its actual media content.
    ''' </summary>
    ''' <returns></returns>
    Public Function UpdateTimingFromRelated() As Boolean

        ' Passing Nothing for the seed gives 0, and no date means every child counts as valid.
        Return UpdateTimingFromRelated(Nothing, Nothing)

    End Function

    ''' <summary>
    ''' Copies timing into this item from its children and returns True when the content type is one
    ''' of the three list kinds. It returns False with nothing changed when there is no related
    ''' list, during deserialization, or for any other content type.
    ''' </summary>
    Public Function UpdateTimingFromRelated(validForDateTimeUtc As DateTime?, randomGeneratorSeed As Integer) As Boolean

        If _RelatedMediaItems Is Nothing Then Return False

        If _DeserializingInProgress Then Return False

        Dim firstItemToPlay As MediaItem

        Select Case _ContentType
            Case ContentTypesEnum.MediaListAll

                ' Sums each valid child's Extro.Start, clamped at zero. For example, children with
                ' extros starting at 180 s and 200 s give 380 s.
                Dim totalItemLength = TimeSpan.FromTicks(_RelatedMediaItems.Where(Function(m) Not validForDateTimeUtc.HasValue OrElse m.IsValidForDateTime(validForDateTimeUtc)).Sum(Function(m) Max(m.Extro.Start.Ticks, 0)))
                Dim lastItemLength As TimeSpan
                ' Called after the sum is taken but before any of this item's lengths are
                ' rewritten.
                CheckTimings()

                If _RelatedMediaItems.Count = 0 Then

                    TotalLength = TimeSpan.Zero
                    MediaLength.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                    Extro.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                    Intro.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)

                Else
                    ' The last child is taken without the date filter, so its extro length is
                    ' added even when it is not valid for the date.
                    Dim lastItem As MediaItem = _RelatedMediaItems.LastOrDefault

                    If lastItem IsNot Nothing Then lastItemLength = lastItem.Extro.Length

                    ' Setup the master item to account for the length of all the sub items.
                    TotalLength = totalItemLength + lastItemLength

                    ' Continuing the example, a 10 s last extro gives a media length of 0 to 390 s
                    ' and an extro of 380 to 390 s.
                    Me.MediaLength.SetStartAndEnd(TimeSpan.Zero, totalItemLength + lastItemLength)

                    'Only the last sub item should have an Extro
                    Extro.SetStartAndEnd(totalItemLength, _MediaLength.End)

                    'Only the first sub item can have an Intro section
                    Intro.SetStartAndEnd(_RelatedMediaItems(0).Intro)

                End If

                Dim hookLength As TimeSpan
                ' Hook length is the sum of every child's hook length, clamped at zero each, with
                ' no date filter.
                hookLength = TimeSpan.FromTicks(_RelatedMediaItems.Sum(Function(m) Max(m.Hook.Length.Ticks, 0)))
                Hook.SetStartAndEnd(TimeSpan.Zero, hookLength)

                Return True

            Case ContentTypesEnum.MediaListRandom

                ' The random child is picked by the shared resolver, seeded so that the same seed
                ' gives the same pick.
                firstItemToPlay = MediaEngCoreShared.ResolveActualMediaToPlay(Me, validForDateTimeUtc, randomGeneratorSeed).ItemToPlay

            Case ContentTypesEnum.MediaListRotate

                ' No generator is passed. The start point is SelectedRelatedMediaItemIndex, and
                ' the first item of the flattened result is the one to play.
                Dim flattenedList = GetSelfAndRelatedAsFlattened(Nothing, validForDateTimeUtc)

                firstItemToPlay = flattenedList?.FirstOrDefault()

            Case Else
                Return False

        End Select

        ' With nothing to play, only the total length and loops are reset. Media, intro, extro and
        ' hook timings keep their previous values.
        If firstItemToPlay Is Nothing Then
            TotalLength = TimeSpan.Zero
            CheckTimings()
            Loops.Clear()
            Return True
        End If


        Dim opItemSet = firstItemToPlay

        ' Negative totals from the chosen item are clamped to zero.
        TotalLength = Max(opItemSet.TotalLength, TimeSpan.Zero)

        MediaLength.SetStartAndEnd(opItemSet.MediaLength)

        Extro.SetStartAndEnd(opItemSet.Extro)   'using actual media's actual timing

        Intro.SetStartAndEnd(opItemSet.Intro)     'using actual media's actual timing

        Hook.SetStartAndEnd(opItemSet.Hook)       'using actual media's actual timing

        ' The loops are replaced, not merged, so they always mirror the chosen item's loops.
        Loops.Clear()
        Loops.AddRange(opItemSet.Loops)

        Return True

    End Function

    ''' <summary>
    ''' Wraps the media item tree into a flattened list of MediaItems with all item types represented as actual specified indexes or random selections in the list.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Nested list categories are enumerated from the specified index or with selected random sets included in place in the list.</remarks>
    Public Function GetSelfAndRelatedAsFlattened(generator As Random, validForDateTimeUtc As Date?) As MediaItems

        Dim theFlattenedList As New MediaItems

        Select Case _ContentType

            Case ContentTypesEnum.MediaListAll
                If _RelatedMediaItems Is Nothing Then Return Nothing

                For Each relatedMediaItem In _RelatedMediaItems

                    Dim relatedMediaItemAsFlattened = relatedMediaItem.GetSelfAndRelatedAsFlattened(generator, validForDateTimeUtc)
                    ' A child returning Nothing adds nothing. Empty children do not stop the loop.
                    If relatedMediaItemAsFlattened IsNot Nothing Then theFlattenedList.AddRange(relatedMediaItemAsFlattened)

                Next

            Case ContentTypesEnum.MediaListRandom

                If _RelatedMediaItems Is Nothing Then Return Nothing

                ' Children that are not valid for the date are passed to RandomItem along with the
                ' date. When no child is picked, the result is an empty list rather than Nothing.
                Dim randomSelectedItem As MediaItem = _RelatedMediaItems.RandomItem(generator, validForDateTimeUtc)

                If randomSelectedItem IsNot Nothing Then

                    Dim randomSelectedItemAsFlattened = randomSelectedItem.GetSelfAndRelatedAsFlattened(generator, validForDateTimeUtc)
                    If randomSelectedItemAsFlattened IsNot Nothing Then theFlattenedList.AddRange(randomSelectedItemAsFlattened)

                End If

            Case ContentTypesEnum.MediaListRotate
                If _RelatedMediaItems Is Nothing Then Return Nothing

                Dim foundValidItem = False

                ' Start with the item's rotation index if it is within range, but if it is not use the first item in the list.
                Dim actualRotationIndex = ToRange(Me.SelectedRelatedMediaItemIndex, 0, Me.RelatedMediaItems.Count - 1)

                ' Tries each child at most once, wrapping from the end to index 0. With 3 children
                ' and a start index of 2, the order is 2, 0, 1.
                For i = 0 To _RelatedMediaItems.Count - 1

                    'Get the rotation list item to test if it needs to get added to the list or not
                    Dim relatedMediaItem = _RelatedMediaItems(actualRotationIndex)

                    'skip items whose content does not exist
                    If relatedMediaItem.ContentExists = ContentExistsEnum.No AndAlso relatedMediaItem.LocalContentExists <> ContentExistsEnum.Yes Then GoTo NextRotItem

                    'test the item for IsValidForDateTime
                    If validForDateTimeUtc IsNot Nothing AndAlso Not relatedMediaItem.IsValidForDateTime(validForDateTimeUtc) Then GoTo NextRotItem

                    'if the specified UTC date is nothing the test does not apply so always succeeds.
                    Dim relatedMediaItemAsFlattened = relatedMediaItem.GetSelfAndRelatedAsFlattened(generator, validForDateTimeUtc)
                    ' A non-Nothing result counts as found even when it is empty. That ends the
                    ' search, so a later child is not tried.
                    If relatedMediaItemAsFlattened IsNot Nothing Then

                        theFlattenedList.AddRange(relatedMediaItemAsFlattened)

                        foundValidItem = True

                        Exit For 'Only need to add the first valid item to the playlist for a rotating list item.

                    End If

NextRotItem:

                    ' The skip checks jump here, so a skipped child still advances the index and
                    ' uses up one pass of the loop.
                    actualRotationIndex += 1
                    If actualRotationIndex >= _RelatedMediaItems.Count Then actualRotationIndex = 0

                Next

                ' Unlike the other list kinds, a rotation with no usable child returns Nothing
                ' rather than an empty list.
                If Not foundValidItem Then Return Nothing

            Case Else

                ' Standalone item, with a valid date/time check if specified.
                If Not validForDateTimeUtc.HasValue OrElse IsValidForDateTime(validForDateTimeUtc) Then theFlattenedList.Add(Me)

        End Select

        Return theFlattenedList

    End Function

    Public Property NowPlayingItems As List(Of MediaNowPlayingItem)
        Get
            ' Created on first read, like RelatedMediaItems, so callers never get Nothing from the
            ' property.
            If _NowPlayingItems Is Nothing Then _NowPlayingItems = New List(Of MediaNowPlayingItem)
            Return _NowPlayingItems
        End Get
        Set(value As List(Of MediaNowPlayingItem))

            If _NowPlayingItems IsNot Nothing AndAlso _NowPlayingItems.Equals(value) Then Return

            _NowPlayingItems = value
            NotifyPropertyChanged()

        End Set
    End Property

    ''' <summary>
    ''' Reports an empty list as Nothing so the serializer leaves it out. The setter writes the
    ''' field with no notification.
    ''' </summary>
    <DataMember(Name:="NowPlayingItems", EmitDefaultValue:=False, Order:=15)>
    Private Property NowPlayingItemsSerializer As List(Of MediaNowPlayingItem)
        Get
            If _NowPlayingItems Is Nothing OrElse _NowPlayingItems.Count = 0 Then Return Nothing

            Return _NowPlayingItems
        End Get
        Set(value As List(Of MediaNowPlayingItem))
            _NowPlayingItems = value
        End Set
    End Property

    Public Function ShouldSerializeNowPlayingItems() As Boolean
        Return _NowPlayingItems IsNot Nothing AndAlso _NowPlayingItems.Count > 0
    End Function

    ''' <summary>
    ''' Stored under the short name "BIMId". A zero id counts as no bound item in HasBoundItem.
    ''' </summary>
    <DataMember(Name:="BIMId", EmitDefaultValue:=False, Order:=16)>
    Public Property BoundItemMediaId As Integer
        Get
            Return _BoundItemMediaId
        End Get
        Set(value As Integer)

            If Not _BoundItemMediaId.Equals(value) Then

                _BoundItemMediaId = value

                NotifyPropertyChanged()
                ' HasBoundItem depends on both the id and the position, so both setters announce
                ' it.
                NotifyPropertyChanged(NameOf(HasBoundItem))

            End If

        End Set
    End Property

    <DataMember(Name:="BIMP", EmitDefaultValue:=False, Order:=16)>
    Public Property BoundItemPosition As BoundItemPositionEnum
        Get
            Return _BoundItemPosition
        End Get
        Set(value As BoundItemPositionEnum)

            If Not _BoundItemPosition.Equals(value) Then

                _BoundItemPosition = value

                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(HasBoundItem))

            End If

        End Set
    End Property

    Public ReadOnly Property HasBoundItem As Boolean
        Get
            ' True only when the id and the position are both non-zero. Setting one alone does not
            ' make an item bound.
            Return _BoundItemMediaId <> 0 AndAlso _BoundItemPosition <> 0
        End Get
    End Property

    Public Property Copyright As MediaCopyright
        Get
            ' Not created on read, so callers must allow for Nothing.
            Return _Copyright
        End Get
        Set(value As MediaCopyright)

            If _Copyright IsNot Nothing AndAlso _Copyright.Equals(value) Then Return

            _Copyright = value
            NotifyPropertyChanged()

        End Set
    End Property

    <DataMember(Name:="Copyright", EmitDefaultValue:=False)>
    Private Property CopyrightSerializer As MediaCopyright
        Get
            If _Copyright Is Nothing OrElse Not _Copyright.HasContent() Then Return Nothing

            Return _Copyright
        End Get
        Set(value As MediaCopyright)
            _Copyright = value
        End Set
    End Property

    Public Event CopyrightPropertyChanged As CopyrightPropertyChangedEventHandler

    Private Sub _Copyright_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Copyright.PropertyChanged

        RaiseEvent CopyrightPropertyChanged(sender, e)

    End Sub

    Public Property ImageLocations As ObservableCollection(Of MediaImage)
        Get
            ' Created on first read, like the other list properties.
            If _ImageLocations Is Nothing Then _ImageLocations = New ObservableCollection(Of MediaImage)
            Return _ImageLocations
        End Get
        Set(value As ObservableCollection(Of MediaImage))

            If _ImageLocations IsNot Nothing AndAlso _ImageLocations.Equals(value) Then Return

            _ImageLocations = value
            NotifyPropertyChanged()

        End Set
    End Property

    <DataMember(Name:="ImageLocations", EmitDefaultValue:=False)>
    Private Property ImageLocationsSerializer As ObservableCollection(Of MediaImage)
        Get
            ' Reports an empty collection as Nothing so it is left out of the serialized output.
            If _ImageLocations Is Nothing OrElse _ImageLocations.Count = 0 Then Return Nothing

            Return _ImageLocations
        End Get
        Set(value As ObservableCollection(Of MediaImage))
            _ImageLocations = value
        End Set
    End Property

    Public Function ShouldSerializeImageLocations() As Boolean
        Return _ImageLocations IsNot Nothing AndAlso _ImageLocations.Count > 0
    End Function

    ''' <summary>
    ''' Always installs a new collection copied from the list, so later edits to the list do not
    ''' reach this item. Nothing gives an empty collection.
    ''' </summary>
    Public Sub SetImageLocations(value As List(Of MediaImage))

        If value Is Nothing Then
            ImageLocations = New ObservableCollection(Of MediaImage)
            Return
        End If

        ImageLocations = New ObservableCollection(Of MediaImage)(value)

    End Sub

    Public ReadOnly Property TemporaryImageFiles As List(Of String)
        Get
            ' Created on first read and never replaced, so callers add to this same list.
            If _TemporaryImageFiles Is Nothing Then _TemporaryImageFiles = New List(Of String)
            Return _TemporaryImageFiles
        End Get
    End Property

    <DataMember(EmitDefaultValue:=False)>
    Public Property FirstReleaseYear As Short?
        Get
            Return _FirstReleaseYear
        End Get
        Set(value As Short?)

            ' Nullable Equals treats two Nothing values as equal, so clearing an already empty
            ' year does not notify.
            If Not _FirstReleaseYear.Equals(value) Then

                _FirstReleaseYear = value
                NotifyPropertyChanged()

            End If

        End Set
    End Property

    Public Property CustomFields As ObservableDictionary(Of Integer, String)
        Get
            ' Not created on read. Callers must allow for Nothing until a dictionary is assigned
            ' or loaded.
            Return _CustomFields
        End Get
        Set(value As ObservableDictionary(Of Integer, String))

            If _CustomFields IsNot Nothing AndAlso _CustomFields.Equals(value) Then Return

            _CustomFields = value
            NotifyPropertyChanged()

        End Set
    End Property

    <DataMember(Name:="CustomFields", EmitDefaultValue:=False, Order:=13)>
    Private Property CustomFieldsSerializer As ObservableDictionary(Of Integer, String)
        Get
            ' Order 13 writes the custom fields before the related lists. A missing or empty
            ' dictionary is left out.
            If Not ShouldSerializeCustomFields() Then Return Nothing

            Return _CustomFields
        End Get
        Set(value As ObservableDictionary(Of Integer, String))
            _CustomFields = value
        End Set
    End Property

    Public Function ShouldSerializeCustomFields() As Boolean
        Return _CustomFields IsNot Nothing AndAlso _CustomFields.Count > 0
    End Function

    Public Event CustomFieldsPropertyChanged As CustomFieldsPropertyChangedEventHandler

    ''' <summary>
    ''' Forwards each dictionary change as CustomFieldsPropertyChanged, with the dictionary's own
    ''' sender and arguments.
    ''' </summary>
    Private Sub _CustomFields_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _CustomFields.CollectionChanged

        RaiseEvent CustomFieldsPropertyChanged(sender, e)

    End Sub

    ''' <summary>
    ''' Replaces each tag anywhere in the text, ignoring case, with a URL-encoded value. For
    ''' example, "q=&lt;artist&gt;+&lt;ItemTitle&gt;" with artist "A B" and title "X" gives
    ''' "q=A+B+X".
    ''' </summary>
    Public Function ProcessTags(tagString As String) As String

        Dim copyrightTitle As String = _ItemTitle
        Dim artistName As String = ""

        ' Only the first artist is used. With no artists, the artist tags become empty.
        If _Artists.Count > 0 Then artistName = _Artists.First.ArtistName

        Dim performer As String = artistName

        If _Copyright IsNot Nothing Then
            With _Copyright
                If .CopyrightTitle > "" Then copyrightTitle = .CopyrightTitle
                If .Performer > "" Then performer = .Performer
            End With
        End If

        tagString = Replace(tagString, "<ITEMTITLE>", WebUtility.UrlEncode(_ItemTitle), 1, -1, CompareMethod.Text)
        tagString = Replace(tagString, "<ALBUMTITLE>", WebUtility.UrlEncode(_AlbumTitle), 1, -1, CompareMethod.Text)
        tagString = Replace(tagString, "<ARTIST>", WebUtility.UrlEncode(artistName), 1, -1, CompareMethod.Text)
        tagString = Replace(tagString, "<ARTISTNAME>", WebUtility.UrlEncode(artistName), 1, -1, CompareMethod.Text)
        tagString = Replace(tagString, "<PERFORMER>", WebUtility.UrlEncode(performer), 1, -1, CompareMethod.Text)
        tagString = Replace(tagString, "<COPYRIGHT>", WebUtility.UrlEncode(copyrightTitle), 1, -1, CompareMethod.Text)
        tagString = Replace(tagString, "<MUSICTITLE>", WebUtility.UrlEncode(copyrightTitle), 1, -1, CompareMethod.Text)
        tagString = Replace(tagString, "<PRODUCTTITLE>", WebUtility.UrlEncode(copyrightTitle), 1, -1, CompareMethod.Text)

        Return tagString

    End Function

#End Region

End Class
