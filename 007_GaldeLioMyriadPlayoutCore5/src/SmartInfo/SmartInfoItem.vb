' Holds everything shown about one media or log item: title, artists with a selected artist, year,
' ISRC, notes, images and the state of the Wikipedia and Twitter lookups, as a bindable object
' that DataContract serialization can carry. The constructors set the three info levels to
' Loading, switch Twitter and Wikipedia to Disabled when offline, then fill from a MediaItem or
' LogItem through FillFromMediaItem or FillFromLogItem. Each setter raises PropertyChanged only
' when the value changes, plus the computed properties that depend on it. Collection setters clear
' the previous collection and reset the matching selection index, which the index setters keep
' within the collection. SelectedImage is loaded lazily from the selected image location and
' dropped whenever that index changes.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows.Media.Imaging
Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo
<DataContract()>
Public Class SmartInfoItem
  Implements INotifyPropertyChanged

#Region "Init"
  Public Sub New()
    _ItemNotesInfoLevel = InformationLevelEnum.Loading
    _WikipediaInfoLevel = InformationLevelEnum.Loading
    _TwitterInfoLevel = InformationLevelEnum.Loading
  End Sub

  ''' <summary>
  ''' Only Twitter and Wikipedia depend on the flag; ItemNotesInfoLevel stays Loading either way.
  ''' </summary>
  Public Sub New(onlineEnabled As Boolean)
    Me.New()
    Me.TwitterInfoLevel = If(onlineEnabled, InformationLevelEnum.Loading, InformationLevelEnum.Disabled)
    Me.WikipediaInfoLevel = If(onlineEnabled, InformationLevelEnum.Loading, InformationLevelEnum.Disabled)
  End Sub

  ''' <summary>
  ''' Passes fillImages as False, so ImageLocations stays Nothing here; call FillFromMediaItem with
  ''' True afterwards to get images.
  ''' </summary>
  Public Sub New(item As MyriadMediaEngineCore5.MediaItem, onlineEnabled As Boolean)
    Me.New(onlineEnabled)
    FillFromMediaItem(item, False, onlineEnabled)
  End Sub

  ''' <summary>
  ''' A Nothing item leaves the object unchanged. Artists is replaced only when the item has at
  ''' least one artist, so an item without artists keeps the previous list. Assigning Artists resets
  ''' SelectedArtistIndex, which the info level checks below rely on.
  ''' </summary>
  Friend Sub FillFromMediaItem(item As MyriadMediaEngineCore5.MediaItem, fillImages As Boolean, onlineEnabled As Boolean)
    If item IsNot Nothing Then
      'Primary Info
      Me.MediaId = item.MediaId
      Me.ItemType = item.ItemType
      Me.ItemTitle = item.ItemTitle
      Me.DisplayAs = item.DisplayAs
      If item.Artists.Count > 0 Then
        ' Each artist is wrapped in a new ArtistInfo built from the source artist rather than
        ' added as the same object.
        Dim artists As New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ArtistInfo)
        For Each artist In item.Artists
          artists.Add(New GaldeLio.MyriadMediaEngineCore5.ArtistInfo(artist))
        Next
        Me.Artists = artists
      End If
      Me.DisplayBy = item.DisplayBy

      'Other
      If onlineEnabled Then
        ' Spot items keep whatever level they already had, Loading from the constructor. Example:
        ' one artist named "X" and no screen name gives a SelectedArtistName of "X", so Twitter
        ' stays Loading; with no WikipediaPage either, Wikipedia becomes None.
        If Not Me.ItemType = MyriadMediaEngineCore5.MyriadItemTypes.Spot Then
          If String.IsNullOrWhiteSpace(Me.TwitterScreenName) And String.IsNullOrWhiteSpace(Me.SelectedArtistName) Then Me.TwitterInfoLevel = InformationLevelEnum.None
          If String.IsNullOrWhiteSpace(Me.TwitterScreenName) And String.IsNullOrWhiteSpace(Me.WikipediaPage) Then Me.WikipediaInfoLevel = InformationLevelEnum.None
        End If
      Else
        Me.TwitterInfoLevel = InformationLevelEnum.Disabled
        Me.WikipediaInfoLevel = InformationLevelEnum.Disabled
      End If

      ' Without a release year the previous Year is kept, and ItemTitleYear then shows no year if
      ' it is still 0.
      If item.FirstReleaseYear.HasValue Then Me.Year = item.FirstReleaseYear.Value
      If item.Copyright IsNot Nothing Then Me.ISRC = item.Copyright.ISRC

      ' The notes go into a new collection; its setter selects the first note, or -1 when the
      ' collection is empty.
      If item.Notes IsNot Nothing Then Me.ItemNotes = New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ItemNote)(item.Notes)
      ' With no notes the level is not changed, so it normally stays Loading.
      If Me.HasItemNotes Then Me.ItemNotesInfoLevel = InformationLevelEnum.Results

      ' Both conditions are evaluated, since And does not short-circuit; item is already known to
      ' be non-Nothing here.
      If fillImages And item.ImageLocations IsNot Nothing Then Me.ImageLocations = New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.MediaImage)(item.ImageLocations)
    End If
  End Sub


#End Region

#Region "Properties"
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' Raised synchronously on whichever thread runs the setter.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  <DataMember(EmitDefaultValue:=False)>
  Public Property ItemType As MyriadMediaEngineCore5.MyriadItemTypes
    Get
      Return _ItemType
    End Get
    Set(value As MyriadMediaEngineCore5.MyriadItemTypes)
      If Not _ItemType.Equals(value) Then
        _ItemType = value
        NotifyPropertyChanged("ItemType")
      End If
    End Set
  End Property
  Private _ItemType As MyriadMediaEngineCore5.MyriadItemTypes

  <DataMember(EmitDefaultValue:=False)>
  Public Property MediaId As Integer
    Get
      Return _MediaId
    End Get
    Set(value As Integer)
      If Not _MediaId.Equals(value) Then
        _MediaId = value
        NotifyPropertyChanged("MediaId")
      End If
    End Set
  End Property
  Private _MediaId As Integer

  <DataMember(EmitDefaultValue:=False)>
  Public Property ItemTitle As String
    Get
      Return _ItemTitle
    End Get
    Set(value As String)
      ' Strings are compared ordinally and case-sensitively. While the field is Nothing every
      ' assignment raises, even when Nothing is assigned again. ItemTitleYear is also notified
      ' because it is built from the title.
      If _ItemTitle Is Nothing OrElse Not _ItemTitle.Equals(value) Then
        _ItemTitle = value
        NotifyPropertyChanged("ItemTitle")
        NotifyPropertyChanged("ItemTitleYear")
      End If
    End Set
  End Property
  Private _ItemTitle As String

  <DataMember(EmitDefaultValue:=False)>
  Public Property DisplayAs As String
    Get
      Return _DisplayAs
    End Get
    Set(value As String)
      If _DisplayAs Is Nothing OrElse Not _DisplayAs.Equals(value) Then
        _DisplayAs = value
        NotifyPropertyChanged("DisplayAs")
      End If
    End Set
  End Property
  Private _DisplayAs As String

  <DataMember(EmitDefaultValue:=False)>
  Public Property Artists As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ArtistInfo)
    Get
      ' Reading Artists while it is Nothing creates an empty list through the setter, so a plain
      ' read can raise Artists notifications and set SelectedArtistIndex to -1.
      If _Artists Is Nothing Then Artists = New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ArtistInfo)
      Return _Artists
    End Get
    Set(value As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ArtistInfo))
      ' Compares by reference, so assigning the same instance does nothing. The previous
      ' collection is cleared before it is replaced, which also empties it for anyone else holding
      ' it.
      If _Artists Is Nothing OrElse Not _Artists.Equals(value) Then
        If _Artists IsNot Nothing Then _Artists.Clear()
        _Artists = value
        NotifyPropertyChanged("Artists")
        NotifyPropertyChanged("HasMultipleArtists")
        NotifyPropertyChanged("HasArtistSplitSuggestions")
        ' Asking for index 0 lets the index setter apply the bounds; an empty or Nothing list
        ' gives -1.
        Me.SelectedArtistIndex = 0
      End If
    End Set
  End Property
  Private _Artists As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ArtistInfo)

  Public ReadOnly Property HasMultipleArtists As Boolean
    Get
      ' Reads the field directly so that the check does not trigger the lazy creation in the
      ' Artists getter.
      Return _Artists IsNot Nothing AndAlso _Artists.Count > 1
    End Get
  End Property

  Public ReadOnly Property HasArtistSplitSuggestions As Boolean
    Get
      ' Offers a split only when there is exactly one artist, its name is not blank, Verified is
      ' Nothing or not above 0, and SmartProcessArtistNameString returns more than one name.
      If _Artists IsNot Nothing AndAlso _Artists.Count = 1 Then
        'only applies to when only 1 artist is already in list
        'Check that it's not already validated (verified = 1)
        Dim name As String = _Artists(0).ArtistName
        If String.IsNullOrWhiteSpace(name) Then Return False
        If _Artists(0).Verified IsNot Nothing AndAlso _Artists(0).Verified > 0 Then Return False

        Dim splitNames As List(Of String) = MyriadMediaEngineCore5.MediaEngCoreShared.SmartProcessArtistNameString(name)
        If splitNames Is Nothing OrElse splitNames.Count <= 1 Then Return False
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  <DataMember(EmitDefaultValue:=False)>
  Public Property SelectedArtistIndex As Integer
    Get
      Return _SelectedArtistIndex
    End Get
    Set(value As Integer)
      ' SelectedArtistId and SelectedArtistName index the list directly with this value, so it
      ' must stay between 0 and Count - 1 while the list has entries, and be -1 when it has none.
      If _Artists Is Nothing OrElse _Artists.Count = 0 Then
        value = -1
      Else
        value = ToRange(value, 0, _Artists.Count - 1)
      End If

      ' The dependent Id and Name notifications are raised only when the index value itself
      ' changes.
      If Not _SelectedArtistIndex.Equals(value) Then
        _SelectedArtistIndex = value
        NotifyPropertyChanged("SelectedArtistIndex")
        NotifyPropertyChanged("SelectedArtistId")
        NotifyPropertyChanged("SelectedArtistName")
      End If
    End Set
  End Property
  ''' <summary>
  ''' -1 means no artist is selected.
  ''' </summary>
  Private _SelectedArtistIndex As Integer = -1

  Public ReadOnly Property SelectedArtistId As Integer
    Get
      ' Returns 0 rather than throwing when there is no selection or no list.
      If _SelectedArtistIndex < 0 Then Return 0
      If _Artists Is Nothing OrElse _Artists.Count = 0 Then Return 0
      Return _Artists(_SelectedArtistIndex).ArtistId
    End Get
  End Property

  Public ReadOnly Property SelectedArtistName As String
    Get
      ' Returns Nothing when there is no selection or no list; FillFromMediaItem and IsSame both
      ' rely on this.
      If _SelectedArtistIndex < 0 Then Return Nothing
      If _Artists Is Nothing OrElse _Artists.Count = 0 Then Return Nothing
      Return _Artists(_SelectedArtistIndex).ArtistName
    End Get
  End Property

  <DataMember(EmitDefaultValue:=False)>
  Public Property DisplayBy As String
    Get
      Return _DisplayBy
    End Get
    Set(value As String)
      If _DisplayBy Is Nothing OrElse Not _DisplayBy.Equals(value) Then
        _DisplayBy = value
        NotifyPropertyChanged("DisplayBy")
      End If
    End Set
  End Property
  Private _DisplayBy As String

  <DataMember(EmitDefaultValue:=False)>
  Public Property Year As Short
    Get
      Return _Year
    End Get
    Set(value As Short)
      If Not _Year.Equals(value) Then
        _Year = value
        NotifyPropertyChanged("Year")
        NotifyPropertyChanged("ItemTitleYear")
      End If
    End Set
  End Property
  Private _Year As Short

  <DataMember(EmitDefaultValue:=False)>
  Public Property ISRC As String
    Get
      Return _ISRC
    End Get
    Set(value As String)
      If _ISRC Is Nothing OrElse Not _ISRC.Equals(value) Then
        _ISRC = value
        NotifyPropertyChanged("ISRC")
      End If
    End Set
  End Property
  Private _ISRC As String

  Public ReadOnly Property ItemTitleYear As String
    Get
      ' A blank title gives "", whatever the year. A Year of 0 or less gives the title alone;
      ' otherwise the year, formatted through ToInvariantString, goes in brackets, so "Song" with
      ' 1999 gives "Song (1999)".
      If String.IsNullOrWhiteSpace(_ItemTitle) Then Return ""
      If Me.Year <= 0 Then
        Return _ItemTitle
      Else
        Return String.Format("{0} ({1})", Me.ItemTitle, ToInvariantString(Me.Year))
      End If
    End Get
  End Property


  <DataMember(EmitDefaultValue:=False)>
  Public Property ItemNotesInfoLevel As InformationLevelEnum
    Get
      Return _ItemNotesInfoLevel
    End Get
    Set(value As InformationLevelEnum)
      If Not _ItemNotesInfoLevel.Equals(value) Then
        _ItemNotesInfoLevel = value
        NotifyPropertyChanged("ItemNotesInfoLevel")
      End If
    End Set
  End Property
  Private _ItemNotesInfoLevel As InformationLevelEnum = InformationLevelEnum.Loading

  <DataMember(EmitDefaultValue:=False)>
  Public Property ItemNotes As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ItemNote)
    Get
      Return _ItemNotes
    End Get
    Set(value As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ItemNote))
      ' Same reference rule as Artists: the old collection is cleared before replacement. The
      ' first note is selected when there are any, otherwise the index becomes -1.
      If _ItemNotes Is Nothing OrElse Not _ItemNotes.Equals(value) Then
        If _ItemNotes IsNot Nothing Then _ItemNotes.Clear()
        _ItemNotes = value
        NotifyPropertyChanged("ItemNotes")
        NotifyPropertyChanged("HasItemNotes")
        If _ItemNotes IsNot Nothing AndAlso _ItemNotes.Count > 0 Then
          Me.SelectedItemNoteIndex = 0
        Else
          Me.SelectedItemNoteIndex = -1
        End If
      End If
    End Set
  End Property
  Private _ItemNotes As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ItemNote)

  Public ReadOnly Property HasItemNotes As Boolean
    Get
      If _ItemNotes Is Nothing OrElse _ItemNotes.Count = 0 Then Return False
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Not a DataMember, unlike ItemNotes, so the selection is not serialized.
  ''' </summary>
  Public Property SelectedItemNoteIndex As Integer
    Get
      Return _SelectedItemNoteIndex
    End Get
    Set(value As Integer)
      If _ItemNotes Is Nothing OrElse _ItemNotes.Count = 0 Then
        value = -1
      Else
        value = ToRange(value, 0, _ItemNotes.Count - 1)
      End If

      If Not _SelectedItemNoteIndex.Equals(value) Then
        _SelectedItemNoteIndex = value
        NotifyPropertyChanged("SelectedItemNoteIndex")
        NotifyPropertyChanged("SelectedItemNote")
      End If
    End Set
  End Property
  Private _SelectedItemNoteIndex As Integer = -1

  Public ReadOnly Property SelectedItemNote As GaldeLio.MyriadMediaEngineCore5.ItemNote
    Get
      If _ItemNotes Is Nothing Then Return Nothing
      ' Checks the bounds again before indexing, so a stale index gives Nothing instead of an
      ' exception.
      If Not IsInRange(_SelectedItemNoteIndex, 0, _ItemNotes.Count - 1) Then Return Nothing
      Return _ItemNotes(_SelectedItemNoteIndex)
    End Get
  End Property


  ''' <summary>
  ''' Not serialized; images only come from the Fill methods when fillImages is True, or from direct
  ''' assignment.
  ''' </summary>
  Public Property ImageLocations As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.MediaImage)
    Get
      Return _ImageLocations
    End Get
    Set(value As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.MediaImage))
      If _ImageLocations Is Nothing OrElse Not _ImageLocations.Equals(value) Then
        If _ImageLocations IsNot Nothing Then _ImageLocations.Clear()
        _ImageLocations = value
        NotifyPropertyChanged("ImageLocations")
        ' When the new list is empty the index is left as it was; the range check in
        ' SelectedImageLocation then returns Nothing.
        If _ImageLocations.Count > 0 Then Me.SelectedImageLocationIndex = 0
      End If
    End Set
  End Property
  Private _ImageLocations As ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.MediaImage)

  Public Property SelectedImageLocationIndex As Integer
    Get
      Return _SelectedImageLocationIndex
    End Get
    Set(value As Integer)
      If _ImageLocations Is Nothing OrElse _ImageLocations.Count = 0 Then
        value = -1
      Else
        value = ToRange(value, 0, _ImageLocations.Count - 1)
      End If

      If Not _SelectedImageLocationIndex.Equals(value) Then
        _SelectedImageLocationIndex = value
        ' Drops the cached bitmap so that the next read of SelectedImage loads the newly selected
        ' location; the notification below prompts bound views to read it again.
        _SelectedImage = Nothing
        NotifyPropertyChanged("SelectedImageLocationIndex")
        NotifyPropertyChanged("SelectedImageLocation")
        NotifyPropertyChanged("SelectedImage")
      End If
    End Set
  End Property
  Private _SelectedImageLocationIndex As Integer = -1

  Public ReadOnly Property SelectedImageLocation As GaldeLio.MyriadMediaEngineCore5.MediaImage
    Get
      If _ImageLocations Is Nothing Then Return Nothing
      If Not IsInRange(_SelectedImageLocationIndex, 0, _ImageLocations.Count - 1) Then Return Nothing
      Return _ImageLocations(_SelectedImageLocationIndex)
    End Get
  End Property


  Public Property SelectedImage As BitmapImage
    Get
      ' Loads and caches the bitmap on first read. Any exception leaves the cache at Nothing, so
      ' the load is tried again on the next read.
      If _SelectedImage Is Nothing AndAlso SelectedImageLocation IsNot Nothing Then
        Try
          Dim converter As New UriToCachedBitmapImageConverter
          _SelectedImage = DirectCast(converter.Convert(SelectedImageLocation.Location, GetType(BitmapImage), Nothing, Nothing), BitmapImage)
        Catch ex As Exception
          _SelectedImage = Nothing
        End Try
      End If
      Return _SelectedImage
    End Get
    Set(value As BitmapImage)
      ' Equals on the bitmap compares by reference here.
      If _SelectedImage Is Nothing OrElse Not _SelectedImage.Equals(value) Then
        _SelectedImage = value
        NotifyPropertyChanged("SelectedImage")
      End If
    End Set
  End Property
  Private _SelectedImage As BitmapImage


  <DataMember(EmitDefaultValue:=False)>
  Public Property WikipediaInfoLevel As InformationLevelEnum
    Get
      Return _WikipediaInfoLevel
    End Get
    Set(value As InformationLevelEnum)
      If Not _WikipediaInfoLevel.Equals(value) Then
        _WikipediaInfoLevel = value
        NotifyPropertyChanged("WikipediaInfoLevel")
      End If
    End Set
  End Property
  Private _WikipediaInfoLevel As InformationLevelEnum = InformationLevelEnum.Loading

  <DataMember(EmitDefaultValue:=False)>
  Public Property WikipediaPage As String
    Get
      Return _WikipediaPage
    End Get
    Set(value As String)
      If _WikipediaPage Is Nothing OrElse Not _WikipediaPage.Equals(value) Then
        _WikipediaPage = value
        NotifyPropertyChanged("WikipediaPage")
        NotifyPropertyChanged("HasWikipediaPage")
      End If
    End Set
  End Property
  Private _WikipediaPage As String

  Public ReadOnly Property HasWikipediaPage As Boolean
    Get
      Return Not String.IsNullOrWhiteSpace(_WikipediaPage)
    End Get
  End Property

  ''' <summary>
  ''' Not a DataMember, so this flag is lost when the object is serialized.
  ''' </summary>
  Public Property WikipediaPageSavedInDatabase As Boolean
    Get
      Return _WikipediaPageSavedInDatabase
    End Get
    Set(value As Boolean)
      If Not _WikipediaPageSavedInDatabase.Equals(value) Then
        _WikipediaPageSavedInDatabase = value
        NotifyPropertyChanged("WikipediaPageSavedInDatabase")
      End If
    End Set
  End Property
  Private _WikipediaPageSavedInDatabase As Boolean

  <DataMember(EmitDefaultValue:=False)>
  Public Property WikipediaIntroHtml As String
    Get
      Return _WikipediaIntroHtml
    End Get
    Set(value As String)
      If _WikipediaIntroHtml Is Nothing OrElse Not _WikipediaIntroHtml.Equals(value) Then
        _WikipediaIntroHtml = value
        NotifyPropertyChanged("WikipediaIntroHtml")
      End If
    End Set
  End Property
  Private _WikipediaIntroHtml As String

  <DataMember(EmitDefaultValue:=False)>
  Public Property WikipediaFullHtml As String
    Get
      Return _WikipediaFullHtml
    End Get
    Set(value As String)
      If _WikipediaFullHtml Is Nothing OrElse Not _WikipediaFullHtml.Equals(value) Then
        _WikipediaFullHtml = value
        NotifyPropertyChanged("WikipediaFullHtml")
      End If
    End Set
  End Property
  Private _WikipediaFullHtml As String


  <DataMember(EmitDefaultValue:=False)>
  Public Property TwitterInfoLevel As InformationLevelEnum
    Get
      Return _TwitterInfoLevel
    End Get
    Set(value As InformationLevelEnum)
      If Not _TwitterInfoLevel.Equals(value) Then
        _TwitterInfoLevel = value
        NotifyPropertyChanged("TwitterInfoLevel")
      End If
    End Set
  End Property
  Private _TwitterInfoLevel As InformationLevelEnum = InformationLevelEnum.Loading


  <DataMember(EmitDefaultValue:=False)>
  Public Property TwitterScreenName As String
    Get
      Return _TwitterScreenName
    End Get
    Set(value As String)
      If _TwitterScreenName Is Nothing OrElse Not _TwitterScreenName.Equals(value) Then
        _TwitterScreenName = value
        NotifyPropertyChanged("TwitterScreenName")
        NotifyPropertyChanged("HasTwitterScreenName")
      End If
    End Set
  End Property
  Private _TwitterScreenName As String

  ''' <summary>
  ''' Not serialized either, like WikipediaPageSavedInDatabase.
  ''' </summary>
  Public Property TwitterScreenNameSavedInDatabase As Boolean
    Get
      Return _TwitterScreenNameSavedInDatabase
    End Get
    Set(value As Boolean)
      If Not _TwitterScreenNameSavedInDatabase.Equals(value) Then
        _TwitterScreenNameSavedInDatabase = value
        NotifyPropertyChanged("TwitterScreenNameSavedInDatabase")
      End If
    End Set
  End Property
  Private _TwitterScreenNameSavedInDatabase As Boolean

  Public ReadOnly Property HasTwitterScreenName As Boolean
    Get
      Return Not String.IsNullOrWhiteSpace(_TwitterScreenName)
    End Get
  End Property

  <DataMember(EmitDefaultValue:=False)>
  Public Property TwitterUserTimeLineResults As List(Of TwitterTweetItemClass)
    Get
      Return _TwitterUserTimeLineResults
    End Get
    Set(value As List(Of TwitterTweetItemClass))
      ' Before the list is replaced, each old tweet's MediaEntityUrls is cleared and then the old
      ' list itself, so callers still holding those tweets see them emptied. Assigning the same
      ' list reference skips all of this.
      If _TwitterUserTimeLineResults Is Nothing OrElse Not _TwitterUserTimeLineResults.Equals(value) Then
        If _TwitterUserTimeLineResults IsNot Nothing Then
          For Each result In _TwitterUserTimeLineResults
            result.MediaEntityUrls.Clear()
          Next

          _TwitterUserTimeLineResults.Clear()
        End If

        _TwitterUserTimeLineResults = value
        NotifyPropertyChanged("TwitterUserTimeLineResults")
      End If
    End Set
  End Property
  Private _TwitterUserTimeLineResults As List(Of TwitterTweetItemClass)

#End Region

  ''' <summary>
  ''' Needs a database and at least one note, otherwise it returns at once. A note is treated as a
  ''' script name when it has no carriage return and matches "*.???*", meaning a dot followed by at
  ''' least three characters, as in "promo.scr".
  ''' </summary>
  Friend Sub ResolveNoteReferences(databaseBasic As MyriadDatabaseBase)
    If databaseBasic Is Nothing Then Exit Sub
    If Not HasItemNotes Then Exit Sub
    For Each note In ItemNotes
      If note.Notes.IndexOf(vbCr, StringComparison.InvariantCultureIgnoreCase) < 0 And note.Notes Like "*.???*" Then
        ' A Nothing result leaves the note text unchanged. Content containing "<html" is replaced
        ' by a fixed message; any other result replaces the note text.
        Dim s As String = databaseBasic.ReadLiveReadScript(note.Notes)
        If s Is Nothing Then Continue For

        If s.IndexOf("<html", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
          note.Notes = "(SmartInfo cannot display HTML notes)"
        Else
          note.Notes = s
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Images are not loaded here either, since fillImages is passed as False.
  ''' </summary>
  Public Sub New(item As LogItem, onlineEnabled As Boolean)
    Me.New(onlineEnabled)
    FillFromLogItem(item, False, onlineEnabled)
    If Not onlineEnabled Then
      Me.TwitterInfoLevel = InformationLevelEnum.Disabled
      Me.WikipediaInfoLevel = InformationLevelEnum.Disabled
    End If
  End Sub

  Friend Sub FillFromLogItem(item As LogItem, fillImages As Boolean, onlineEnabled As Boolean)
    ' Only log items with the Good status bit are read. For any other item, or Nothing, the
    ' object is left unchanged.
    If item IsNot Nothing AndAlso (item.ItemStatus And LogItemStatusEnum.Good) <> 0 Then
      'Primary Info
      Me.MediaId = item.MediaId
      Me.ItemType = item.ItemType
      Me.ItemTitle = item.ItemTitle
      ' The null-conditional reads give Nothing when there is no linked MediaItem, overwriting any
      ' earlier DisplayAs and DisplayBy. A non-blank MediaItem title replaces the log item title.
      Me.DisplayAs = item?.MediaItem?.DisplayAs
      Me.DisplayBy = item?.MediaItem?.DisplayBy
      If Not String.IsNullOrWhiteSpace(item?.MediaItem?.ItemTitle) Then Me.ItemTitle = item.MediaItem.ItemTitle

      ' Starts from the log item's own artists, but uses the MediaItem's artists instead whenever
      ' it has any.
      Dim artistList = If(item IsNot Nothing, item.Artists.ToList, Nothing)
      If item?.MediaItem?.Artists IsNot Nothing AndAlso item.MediaItem.Artists.Count > 0 Then artistList = item.MediaItem.Artists.ToList
      If artistList IsNot Nothing AndAlso artistList.Any Then
        Dim artists As New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ArtistInfo)
        For Each artist In artistList
          ' VB string comparison treats Nothing as "", so artists with a Nothing or empty name are
          ' skipped. If every name is blank, Artists becomes an empty list and the selection
          ' becomes -1.
          If artist.ArtistName > "" Then artists.Add(New GaldeLio.MyriadMediaEngineCore5.ArtistInfo(artist))
        Next
        Me.Artists = artists
      End If

      If onlineEnabled Then
        If Not Me.ItemType = MyriadMediaEngineCore5.MyriadItemTypes.Spot Then
          ' Unlike the MediaItem path, Twitter becomes None whenever there is no screen name, even
          ' when an artist is selected.
          If String.IsNullOrWhiteSpace(Me.TwitterScreenName) Then Me.TwitterInfoLevel = InformationLevelEnum.None
          If String.IsNullOrWhiteSpace(Me.TwitterScreenName) And String.IsNullOrWhiteSpace(Me.WikipediaPage) Then Me.WikipediaInfoLevel = InformationLevelEnum.None
        End If
      Else
        Me.TwitterInfoLevel = InformationLevelEnum.Disabled
        Me.WikipediaInfoLevel = InformationLevelEnum.Disabled
      End If

      If item.Notes IsNot Nothing Then
        ' The log item's notes are ordered by NoteType; the Select keeps each note as it is.
        Me.ItemNotes = New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ItemNote)(item.Notes.OrderBy(Function(n) n.NoteType).Select(Function(n) n))
      End If

      'Secondary
      If item?.MediaItem IsNot Nothing Then
        ' When a MediaItem is linked, its DisplayBy and DisplayAs are applied again here, after
        ' the artists and notes.
        Me.DisplayBy = item.MediaItem.DisplayBy
        Me.DisplayAs = item.MediaItem.DisplayAs
        If item.MediaItem.FirstReleaseYear.HasValue Then Me.Year = item.MediaItem.FirstReleaseYear.Value
        If item.MediaItem.Copyright IsNot Nothing Then Me.ISRC = item.MediaItem.Copyright.ISRC
        If item.MediaItem.Notes IsNot Nothing Then
          ' This is a deferred query: each enumeration re-reads the MediaItem notes, keeps those
          ' valid now, sorts them by NoteType and builds new ItemNote objects.
          Dim s = From n In item.MediaItem.Notes Where n.IsValidNow Order By n.NoteType Select New GaldeLio.MyriadMediaEngineCore5.ItemNote(n.Notes, n.NoteType)
          ' Assigning here makes ItemNotes an empty collection, through the setter, when the log
          ' item had no notes.
          If Me.ItemNotes Is Nothing Then Me.ItemNotes = New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ItemNote)
          For Each note In s
            ' A media note is added only when no existing note has the same NoteType and text,
            ' compared case-insensitively.
            If Me.ItemNotes.Where(Function(n) n.NoteType = note.NoteType AndAlso n.Notes.Equals(note.Notes, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault Is Nothing Then Me.ItemNotes.Add(note)
          Next
          ' Count runs the query again. If it yields any notes, ItemNotes is replaced by a fresh
          ' collection of only the MediaItem's valid notes, and the setter clears the merged
          ' collection. The merged result survives only when there are no valid media notes, and
          ' then it holds just the log item's notes.
          If s.Count > 0 Then
            Me.ItemNotes = New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.ItemNote)(s)
          End If
        End If
        If fillImages And item.MediaItem.ImageLocations IsNot Nothing Then Me.ImageLocations = New ObservableCollection(Of GaldeLio.MyriadMediaEngineCore5.MediaImage)(item.MediaItem.ImageLocations)
      End If

      ' Done after both note sources are applied, so notes from either source set Results.
      If Me.HasItemNotes Then Me.ItemNotesInfoLevel = InformationLevelEnum.Results
    End If
  End Sub

  ''' <summary>
  ''' The code shown assigns None, Loading, Results and Disabled; Disabled is used when online
  ''' lookups are off.
  ''' </summary>
  Public Enum InformationLevelEnum
    None = 0
    NoResults = 1
    Loading = 2
    Results = 4
    Local = 5
    Internet = 6
    Disabled = 10
  End Enum

  ''' <summary>
  ''' The title must match ordinally and case-sensitively, and Nothing matches only Nothing. With no
  ''' selected artist name, it matches only a non-Nothing firstArtist whose name is Nothing, so a
  ''' Nothing firstArtist gives False. With a selected name, it needs a firstArtist with exactly
  ''' that name; for example "A" against "a" gives False.
  ''' </summary>
  Public Function IsSame(title As String, firstArtist As GaldeLio.MyriadMediaEngineCore5.ArtistInfo) As Boolean
    If _ItemTitle Is Nothing Then
      If title IsNot Nothing Then Return False
    Else
      If Not _ItemTitle.Equals(title) Then Return False
    End If
    If Me.SelectedArtistName Is Nothing Then
      If firstArtist IsNot Nothing AndAlso firstArtist.ArtistName Is Nothing Then
      Else
        Return False
      End If
    Else
      If firstArtist Is Nothing Then
        If Me.SelectedArtistName Is Nothing Then
        Else
          Return False
        End If
      Else
        If Not Me.SelectedArtistName.Equals(firstArtist.ArtistName) Then Return False
      End If
    End If
    Return True
  End Function

End Class
End Namespace
