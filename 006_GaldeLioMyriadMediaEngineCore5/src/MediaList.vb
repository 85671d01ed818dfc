Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5

''' <summary>
''' Represents a list of media items for broadcast, along with some other information that
''' controls the broadcast. Each Media Item has a timing in the list. Timings are relative to
''' the start of the list.
''' </summary>
<DataContract()>
Public Class MediaList
  Implements INotifyPropertyChanged
  Implements IDisposable

  Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Fires the PropertyChanged event
  ''' </summary>
  ''' <param name="propName"></param>
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

#Region " list collection management "

  Private WithEvents _Items As ObservableCollection(Of MediaListItem)

    ''' <summary>
    ''' The collection of items in the list
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember()>
  Public Property Items() As ObservableCollection(Of MediaListItem)
    Get
      ' Created lazily, so Items is never Nothing when read.
      If _Items Is Nothing Then _Items = New ObservableCollection(Of MediaListItem)
      Return _Items
    End Get
    Set(ByVal value As ObservableCollection(Of MediaListItem))
      ' Equals is reference equality here. Assigning a new collection rewires CollectionChanged
      ' through WithEvents, moves item observation to the new items and recalculates.
      If _Items Is Nothing OrElse Not (_Items.Equals(value)) Then
        If _Items IsNot Nothing AndAlso _ObserveItemChanges Then
          For Each p As Object In _Items
            If p IsNot Nothing Then RemoveHandler DirectCast(p, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
          Next
        End If
        _Items = value
        If _Items IsNot Nothing AndAlso _ObserveItemChanges Then
          For Each p As Object In _Items
            If p IsNot Nothing Then AddHandler DirectCast(p, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
          Next
        End If
        NotifyPropertyChanged("Items")
        If _Items IsNot Nothing Then UpdateInternalVars()
      End If
    End Set
  End Property

  Private _ObserveItemChanges As Boolean

  ''' <summary>
  ''' If true causes list to handle the change notification events from the items
  ''' </summary>
  ''' <remarks></remarks>
  <DataMember()>
  Public Property ObserveItemChanges() As Boolean
    Get
      Return _ObserveItemChanges
    End Get
    Set(ByVal value As Boolean)
      If Not (_ObserveItemChanges.Equals(value)) Then
        _ObserveItemChanges = value
        If _ObserveItemChanges Then
          'start observing item changes
          Dim p As Object
          For Each p In Items
            ' DirectCast requires every item to implement INotifyPropertyChanged; otherwise it
            ' throws.
            If p IsNot Nothing Then AddHandler DirectCast(p, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
          Next
        Else
          'stop observing item changes
          For Each p As Object In Items
            If p IsNot Nothing Then RemoveHandler DirectCast(p, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
          Next
        End If
        NotifyPropertyChanged("ObserveItemChanges")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Adds the supplied media item to the list
  ''' </summary>
  ''' <param name="mediaItem">Media Item to be added</param>
  Public Sub AddItem(mediaItem As MediaItem)
    AddItem(mediaItem, MediaListItem.ListItemTypeEnum.Full)
  End Sub

  ''' <summary>
  ''' Adds the supplied media item to the list
  ''' </summary>
  ''' <param name="mediaItem">Media Item to be added</param>
  Public Sub AddItem(mediaItem As MediaItem, itemType As MediaListItem.ListItemTypeEnum)
    If mediaItem IsNot Nothing Then
      ' When hook mode is on, any item with a hook is added as a hook, whatever type was
      ' requested.
      If Me.HookMode And mediaItem.Hook.HasLength Then
        'force hook mode if item has a hook
        itemType = MediaListItem.ListItemTypeEnum.Hook
      End If
      Me.Items.Add(New MediaListItem(itemType, mediaItem))
    End If
  End Sub

  ''' <summary>
  ''' Adds the supplied item to the list
  ''' </summary>
  ''' <param name="item">List Item to be added</param>
  Public Sub AddItem(item As MediaListItem)
    Me.Items.Add(item)
  End Sub

  Public Sub AddRange(mediaItems As MediaList)
    If mediaItems IsNot Nothing Then
      ' ToList yields a List(Of MediaListItem), so this resolves to the list-item overload, and
      ' item types are kept as they are rather than re-derived from hook mode.
      AddRange(mediaItems.Items.ToList)
    End If
  End Sub

  Public Sub AddRange(mediaItems As List(Of MediaItem))
    If mediaItems Is Nothing OrElse mediaItems.Count = 0 Then Exit Sub
    Dim itemsToAdd As New List(Of MediaListItem)
    For Each g As MediaItem In mediaItems
      If g IsNot Nothing Then
        Dim itemType As MediaListItem.ListItemTypeEnum
        itemType = MediaListItem.ListItemTypeEnum.Full
        If Me.HookMode And g.Hook.HasLength Then
          'force hook mode if item has a hook
          itemType = MediaListItem.ListItemTypeEnum.Hook
        End If
        itemsToAdd.Add(New MediaListItem(itemType, g))
      End If
    Next
    ' Batch add: collection-change handling skips recalculation while the flag is set, and the
    ' totals are computed once afterwards.
    _InhibitUpdateInternalVars = True
    Me.Items.AddRange(itemsToAdd)
    _InhibitUpdateInternalVars = False
    UpdateInternalVars()
  End Sub

  ''' <summary>
  ''' Add a range of list items to the list.
  ''' </summary>
  ''' <param name="items"></param>
  ''' <remarks></remarks>
  Public Sub AddRange(items As List(Of MediaListItem))
    If items Is Nothing OrElse items.Count = 0 Then Exit Sub
    ' The flag must be cleared again before UpdateInternalVars, or that call exits without doing
    ' anything.
    _InhibitUpdateInternalVars = True 'prevents a lot of unnecessary updates of internal vars
    Me.Items.AddRange(items)
    _InhibitUpdateInternalVars = False
    UpdateInternalVars() 'handles updating internal variables for the list
  End Sub

  ''' <summary>
  ''' Clears the list
  ''' </summary>
  Public Sub ClearItems()
    For Each m As Object In Me.Items
      If m IsNot Nothing Then RemoveHandler DirectCast(m, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
    Next
    Me.Items.Clear()
  End Sub

  ''' <summary>
  ''' Removes all pauses from the list.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub RemoveAllPauses()
    'remove any pauses
    Dim i = 0
    ' The index only advances when nothing was removed, because RemoveAt shifts the later items
    ' down.
    While i < _Items.Count
      If _Items(i).ListItemType = MediaListItem.ListItemTypeEnum.Pause Then
        _Items.RemoveAt(i)
      Else
        i += 1
      End If
    End While
  End Sub

#End Region

#Region " internal var management "

  Private _TotalLength As TimeSpan
  Private _MainLength As TimeSpan
  Private _ExtroLength As TimeSpan
  Private _ExtroOffset As TimeSpan
  Private _FullCount As Integer
  Private _SeparatorCount As Integer
  Private _HookCount As Integer

  ''' <summary>
  ''' total length of list - MainLength + ExtroLength
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property TotalLength As TimeSpan
    Get
      Return _TotalLength
    End Get
    Private Set(value As TimeSpan)
      If Not (_TotalLength.Equals(value)) Then
        _TotalLength = value
        NotifyPropertyChanged("TotalLength")
      End If
    End Set
  End Property

  ''' <summary>
  ''' total length of music in the list
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property MainLength As TimeSpan
    Get
      Return _MainLength
    End Get
    Private Set(value As TimeSpan)
      If Not (_MainLength.Equals(value)) Then
        _MainLength = value
        NotifyPropertyChanged("MainLength")
      End If
    End Set
  End Property

  ''' <summary>
  ''' total extro length
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property ExtroLength As TimeSpan
    Get
      Return _ExtroLength
    End Get
    Private Set(value As TimeSpan)
      If Not (_ExtroLength.Equals(value)) Then
        _ExtroLength = value
        NotifyPropertyChanged("ExtroLength")
      End If
    End Set
  End Property

  ''' <summary>
  ''' returns the length of the main part of the list, before the specified media list
  ''' item. This is relative to the start of the list.
  ''' </summary>
  ''' <remarks></remarks>
  Public Function GetMainLengthBeforeItem(mediaListItem As MediaListItem) As TimeSpan
    Dim itemStartTime As Integer = _Items.IndexOf(mediaListItem)
    ' Returns zero both when the item is not in the list (-1) and when it is the first item (0).
    If itemStartTime <= 0 Then Return TimeSpan.Zero
    Dim itemLengths As TimeSpan = TimeSpan.Zero
    Dim i As Integer
    For i = 0 To itemStartTime - 1
      With _Items(i)
        If .ListItemType <> MediaListItem.ListItemTypeEnum.Pause AndAlso .MediaItem IsNot Nothing AndAlso .MediaItem.HasLength Then itemLengths += .ImpactLength
      End With
    Next
    Return itemLengths
  End Function

  ''' <summary>
  ''' returns the length of the main part of the list, after the specified media list
  ''' item. This is relative to the start of the list.
  ''' </summary>
  ''' <remarks></remarks>
  Public Function GetMainLengthAfterItem(mediaListItem As MediaListItem) As TimeSpan
    Dim itemStartTime As Integer = _Items.IndexOf(mediaListItem)
    ' Returns zero when the item is not found or is the last item.
    If itemStartTime = -1 OrElse itemStartTime >= _Items.Count - 1 Then Return TimeSpan.Zero
    Dim itemLengths As TimeSpan = TimeSpan.Zero
    Dim i As Integer
    For i = itemStartTime + 1 To _Items.Count - 1
      With _Items(i)
        If .ListItemType <> MediaListItem.ListItemTypeEnum.Pause AndAlso .MediaItem IsNot Nothing AndAlso .MediaItem.HasLength Then itemLengths += .ImpactLength
      End With
    Next
    Return itemLengths
  End Function

  ''' <summary>
  ''' supplies extro offset for the list. Spoken extros other positive = error, so this
  ''' offset is subtracted from the actual durations of the extro, when being considered for any
  ''' "running under" slug scheduling.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property ExtroOffset As TimeSpan
    Get
      Return _ExtroOffset
    End Get
    Set(value As TimeSpan)
      If Not (_ExtroOffset.Equals(value)) Then
        _ExtroOffset = value
        ' The summary item is kept in step with the list's extro offset.
        If _SummaryMediaItem IsNot Nothing Then _SummaryMediaItem.ExtroOffset = value
        NotifyPropertyChanged("ExtroOffset")
      End If
    End Set
  End Property

  ''' <summary>
  ''' number of full items in the list
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property FullCount As Integer
    Get
      Return _FullCount
    End Get
    Private Set(value As Integer)
      If Not (_FullCount.Equals(value)) Then
        _FullCount = value
        NotifyPropertyChanged("FullCount")
      End If
    End Set
  End Property

  ''' <summary>
  ''' number of separators in the list
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property SeparatorCount As Integer
    Get
      Return _SeparatorCount
    End Get
    Private Set(value As Integer)
      If Not (_SeparatorCount.Equals(value)) Then
        _SeparatorCount = value
        NotifyPropertyChanged("SeparatorCount")
      End If
    End Set
  End Property

  ''' <summary>
  ''' number of hooks in the list
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property HookCount As Integer
    Get
      Return _HookCount
    End Get
    Private Set(value As Integer)
      If Not (_HookCount.Equals(value)) Then
        _HookCount = value
        NotifyPropertyChanged("HookCount")
      End If
    End Set
  End Property

  Public Event HookModeChangedEvent(sender As MediaList, e As EventArgs)

  Private _HookMode As Boolean

  ''' <summary>
  ''' specifies hook mode is active
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property HookMode As Boolean
    Get
      Return _HookMode
    End Get
    Set(value As Boolean)
      If Not (_HookMode.Equals(value)) Then
        _HookMode = value
        ' Item types and totals are updated before HookModeChangedEvent, so handlers see the new
        ' state.
        NotifyPropertyChanged("HookMode")
        UpdateItemTypes()
        RaiseEvent HookModeChangedEvent(Me, Nothing)
      End If
    End Set
  End Property

  Private Sub UpdateItemTypes()
    'sets list item types for full/hook/separator
    _InhibitUpdateInternalVars = True
    For Each n In _Items
      If n.ListItemType <> MediaListItem.ListItemTypeEnum.Pause AndAlso n.MediaItem IsNot Nothing Then
        ' Items whose hook has no length become plain Full, which drops any other flags they
        ' carried.
        If n.MediaItem.Hook.HasLength Then
          If _HookMode Then
            'set to hook type
            n.ListItemType = MediaListItem.ListItemTypeEnum.Hook Or (n.ListItemType And Not MediaListItem.ListItemTypeEnum.Full)
          Else 'set to full
            n.ListItemType = MediaListItem.ListItemTypeEnum.Full Or (n.ListItemType And Not MediaListItem.ListItemTypeEnum.Hook)
          End If
        Else
          'hook does not have a length so set all types to Full
          n.ListItemType = MediaListItem.ListItemTypeEnum.Full
        End If
      End If
    Next
    _InhibitUpdateInternalVars = False
    UpdateInternalVars()
  End Sub

  ''' <summary>
  ''' notify list that timings have been updated
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Public Event TimingsUpdatedEvent(sender As MediaList, e As EventArgs)

  Private _InhibitUpdateInternalVars As Boolean

  Public Property InhibitUpdateInternalVars As Boolean
    Get
      Return _InhibitUpdateInternalVars
    End Get
    Set(value As Boolean)
      If Not (_InhibitUpdateInternalVars.Equals(value)) Then
        ' This setter does not recalculate. A caller that sets the flag and then clears it must
        ' call UpdateInternalVars itself.
        _InhibitUpdateInternalVars = value
        NotifyPropertyChanged("InhibitUpdateInternalVars")
      End If
    End Set
  End Property

  ''' <summary>
  ''' calculates all list information (timings, counts, etc.). This is called every time anything in the list changes.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub UpdateInternalVars()
    If _IsDisposing Then Exit Sub
    If Me._InhibitUpdateInternalVars Then Exit Sub

    Dim listMainLength As New TimeSpan(0)
    Dim hooks As Integer
    Dim separators As Integer
    Dim fulls As Integer
    ' Without a summary item (for example during deserialization) nothing is recalculated, and the
    ' counts and lengths keep their previous values.
    If _SummaryMediaItem Is Nothing Then Exit Sub

    For Each m As MediaListItem In _Items
      'add up length of only those items that have length, excluding separators and pauses
      If Not (m.ListItemType = MediaListItem.ListItemTypeEnum.Pause Or m.MediaItem Is Nothing) AndAlso m.MediaItem.HasLength Then
        listMainLength = listMainLength + m.ImpactLength
        ' Full is tested before Hook, so an item with both flags counts only as full. Separators
        ' are counted on top of that.
        If CBool(m.ListItemType And MediaListItem.ListItemTypeEnum.Full) Then
          fulls = fulls + 1
        ElseIf CBool(m.ListItemType And MediaListItem.ListItemTypeEnum.Hook) Then
          hooks = hooks + 1
        End If
        'must test separators separately because they come under full/hook group
        If CBool(m.ListItemType And MediaListItem.ListItemTypeEnum.Separator) Then separators = separators + 1
      End If
    Next
    HookCount = hooks
    SeparatorCount = separators
    FullCount = fulls
    MainLength = listMainLength

    'handle summary media item
    Dim summaryMediaItemIntro As New MediaTiming
    If _Items.Count > 0 Then
      'summary item content type is same as first item in list, with intro offset setup from first item in list
      Dim firstItem As MediaListItem = _Items.First
      If firstItem.MediaItem Is Nothing Then
        'no media item, eg. separator
        _SummaryMediaItem.ContentType = MediaItem.ContentTypesEnum.AudioFile
        _SummaryMediaItem.MediaLocation = Nothing
        _SummaryMediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes
      Else
        ' Intro timing is only carried over when the list holds a single item; otherwise the
        ' summary intro stays a new, empty timing.
        If _Items.Count = 1 Then
          'single item in list so give summary item intro offset
          summaryMediaItemIntro.SetXml(firstItem.MediaItem.Intro.GetXml)
        End If
        'media item exists in item. Could be ContentType.Library, so get actual item type
        _SummaryMediaItem.ContentType = firstItem.MediaItem.EffectiveContentType
        _SummaryMediaItem.MediaLocation = firstItem.MediaItem.MediaLocation
        _SummaryMediaItem.CheckContentExists()
      End If
      Dim lastItem As MediaListItem = _Items.Last
      'summary item extro length should be same as last item in list
      If (lastItem.ListItemType And MediaListItem.ListItemTypeEnum.Hook) <> 0 Then
        ' The fixed 0.25 second extro applies whenever the last item carries the Hook flag.
        ExtroLength = TimeSpan.FromSeconds(0.25) 'if last item is hook, use 0.25 seconds as earlier just gives a very late fade
      ElseIf CBool(lastItem.ListItemType And MediaListItem.ListItemTypeEnum.Full) AndAlso lastItem.MediaItem IsNot Nothing Then
        ExtroLength = lastItem.MediaItem.Extro.Length
      Else
        ExtroLength = TimeSpan.Zero
      End If
      ' Example: a main length of 10:00 plus an extro of 0:08 gives a total of 10:08.
      TotalLength = listMainLength + _ExtroLength
      'summary item ending should be same as end of last item in list
      If lastItem.MediaItem IsNot Nothing Then _SummaryMediaItem.Ending = lastItem.MediaItem.Ending
    Else
      'empty list has no length
      TotalLength = TimeSpan.Zero
      'end of list
      _SummaryMediaItem.Ending = MediaItem.MediaEndingEnum.NonSpecific
    End If
    'other summary media item properties - one block
    With _SummaryMediaItem
      .TotalLength = _TotalLength
      .MediaLength.SetStartAndEnd(TimeSpan.Zero, _TotalLength)
      ' The summary extro covers the span from the end of the main part to the end of the list.
      .Extro = New MediaTiming(_MainLength, _TotalLength)
      .Intro = summaryMediaItemIntro
      'set subtitle for summary media item - it is number of items
      Dim count As Integer
      ' The subtitle counts hooks in hook mode and full items otherwise. Example: "1 item", "3
      ' items", "0 items".
      If _HookMode Then count = _HookCount Else count = _FullCount
      .ForceItemSubTitle = String.Format("{0} item{1}", count.ToString, If(count <> 1, "s", ""))
    End With
    'fire timings updated event
    RaiseEvent TimingsUpdatedEvent(Me, New EventArgs)
  End Sub

#End Region

#Region " summary mediaitem "

  Private _SummaryMediaItem As MediaItem

  ''' <summary>
  ''' media item that represents the list
  ''' </summary>
  ''' <remarks></remarks>
  Public Function SummaryMediaItem() As MediaItem
    Return _SummaryMediaItem
  End Function

#End Region

#Region " id, etc. "

  Private _MediaId As Integer = -1

  '<summary>
  'Unique ID for the media item.
  '</summary>
  <DataMember()>
  Public Property MediaId As Integer
    Get
      Return _MediaId
    End Get
    Set(value As Integer)
      If Not (_MediaId.Equals(value)) Then
        _MediaId = value
        ' The summary item is kept in step with the list's MediaId.
        If _SummaryMediaItem IsNot Nothing Then _SummaryMediaItem.MediaId = value
        NotifyPropertyChanged("MediaId")
      End If
    End Set
  End Property

#End Region

#Region " misc. functions "

  ''' <summary>
  ''' Returns a string representation of this object.
  ''' </summary>
  ''' <returns>Returns a string formatted to contain info from each item in the list</returns>
  ''' <remarks></remarks>
  Public Overloads Function ToString() As String
    Dim retVal As String = ""
    For Each d In _Items
      ' Output is "type,id" pairs joined by "|". Items without a media item show an empty id.
      retVal = CStr(retVal & IIf(retVal > "", "|", "") & d.ListItemType & "," & If(d.MediaItem Is Nothing, "", d.MediaItem.MediaId))
    Next
    Return retVal
  End Function

  ''' <summary></summary>
  ''' <param name="fieldContents">A value that specifies which set of fields (persistent, database, host, ...) will be in the resulting XElement</param>
  ''' <returns></returns>
  ''' <remarks>This property handles the conversion from MediaList to XElement</remarks>
  Public Overloads Property Xml(fieldContents As FieldContentsTypeEnum) As XElement
    Get
      Dim xe As New XElement("mediaList")

      ' An item without a media item produces only its type element, because LINQ to XML ignores
      ' Nothing content.
      Dim l = (From m As MediaListItem In _Items
               Select New XElement("mediaListItem",
                                   New XElement("type", m.ListItemType.ToString),
                                   m.MediaItem?.Xml(fieldContents)))
      xe.Add(l)
      Return xe
    End Get
    Set(value As XElement)

    End Set
  End Property

#End Region

#Region " events "

  Public Event ListChangedEvent(sender As MediaList, e As NotifyCollectionChangedEventArgs)

#End Region

#Region " events handler "

  Private Sub _Items_ItemPropertyChangedEvent(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    If _IsDisposing Then Exit Sub

    ' Only these two property changes alter timings or counts; all other item changes are ignored.
    If e.PropertyName = "ListItemType" OrElse e.PropertyName = "ImpactLength" Then
      'either the media item or the list item has become a pause or unpaused, so re-calculate
      UpdateInternalVars()
    End If
  End Sub

  Private Sub MediaList_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
    If _IsDisposing Then Exit Sub

    Select Case e.Action
      Case NotifyCollectionChangedAction.Move
        'do nothing
      Case NotifyCollectionChangedAction.Reset
        For Each m As Object In _Items
          If m IsNot Nothing Then RemoveHandler DirectCast(m, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
        Next
      Case Else
        If e.OldItems IsNot Nothing Then
          For Each m As Object In e.OldItems
            If m IsNot Nothing Then RemoveHandler DirectCast(m, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
          Next
        End If
        ' New items are subscribed only while ObserveItemChanges is on.
        If e.NewItems IsNot Nothing And Me.ObserveItemChanges Then
          For Each m In e.NewItems
            If m IsNot Nothing Then AddHandler DirectCast(m, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
          Next
        End If
    End Select

    ' Runs for every action, including Move, unless a batch operation has set the inhibit flag.
    If Not _InhibitUpdateInternalVars Then UpdateInternalVars() 'calculate list information (timing, count, etc.)
    RaiseEvent ListChangedEvent(Me, e)
  End Sub


#End Region

#Region " constructor and initialize "

  Public Sub New()
    Me.Items = New ObservableCollection(Of MediaListItem)
    ' Created after Items is assigned. Until it exists, UpdateInternalVars exits early.
    _SummaryMediaItem = New MediaItem(_MediaId, "Media List", TimeSpan.Zero)
  End Sub

  Public Sub New(mediaListToCopy As MediaList, observeChanges As Boolean)
    Me.New() 'call our new constructor
    ' Observation is switched on before items are added, so the collection handler subscribes each
    ' copied item.
    If observeChanges Then Me.ObserveItemChanges = True
    'copy objects for strings
    If mediaListToCopy IsNot Nothing Then
      With mediaListToCopy
        _SummaryMediaItem.MediaId = .SummaryMediaItem.MediaId
        _SummaryMediaItem.ItemTitle = .SummaryMediaItem.ItemTitle
        Dim u As Integer
        For u = 0 To .Items.Count - 1
          ' Uses the MediaListItem overload, which adds the source list's item instances rather
          ' than new ones.
          AddItem(.Items(u))
        Next
        ' Set after the items are copied, so a change of mode retypes them. If the mode stays
        ' False, the copied types are kept as they are.
        Me.HookMode = .HookMode
      End With
    End If
  End Sub

  Public Sub New(list As IEnumerable(Of MediaListItem), observeChanges As Boolean)
    Me.New 'call our new constructor

    If observeChanges Then Me.ObserveItemChanges = True
    If list IsNot Nothing Then
      For Each g As MediaListItem In list
        AddItem(g)
      Next
    End If
  End Sub

  Public Sub New(items As MediaItems, observeChanges As Boolean)
    Me.New() 'call our new constructor

    If observeChanges Then Me.ObserveItemChanges = True
    If items IsNot Nothing Then
      For Each g As MediaItem In items
        AddItem(g)
      Next
    End If
    ' An explicit final recalculation. The other constructors rely on the recalculation done by
    ' the collection handler for each added item.
    UpdateInternalVars() 'handles updating internal variables for the list
  End Sub


  <OnSerialized()>
  Friend Sub OnSerializedMethod(context As StreamingContext)

  End Sub

  <OnDeserializing()>
  Friend Sub OnDeserializingMethod(context As StreamingContext)

  End Sub

  <OnDeserialized()>
  Friend Sub OnDeserializedMethod(context As StreamingContext)
    ' DataContract deserialization does not run constructors, so the summary item does not exist
    ' until here. MediaId has already been restored, but its setter could not pass it on, so the
    ' summary item is built from _MediaId and the totals are recalculated.
    _SummaryMediaItem = New MediaItem(_MediaId, "Media List", TimeSpan.Zero)
    UpdateInternalVars()
  End Sub

#End Region

#Region " MixdownToFile "

    Public Class MixdownParams

        ''' <summary> destination filename </summary>
        Public Filename As String

        ''' <summary> destination file attributes (used for new file) </summary>
        Public DestFileAttributes As IO.FileAttributes

        ''' <summary> mixdown audio format </summary>
        Public AudioFormat As AudioFormat

        ''' <summary> for displaying action and progress in UI </summary>
        Public Progress As ProgressClass

        ''' <summary> true=overlaps music-hook, false=overlaps music-extro </summary>
        Public HookMode As Boolean

        ''' <summary> if true, doesn't show dialog, just returns error </summary>
        Public SilentMode As Boolean

        ''' <summary> if hookmode, overlap of music and hook </summary>
        Public HookOverlap As TimeSpan = TimeSpan.FromSeconds(0.25)

        ''' <summary>
        ''' Set for each mixed item so the progress handler knows the item's position in the list.
        ''' </summary>
        Friend CurrentItemIndex As Integer

        ''' <summary> extro length of the last added item </summary>
        Public ReturnedLastAddedItemExtroLength As TimeSpan

        ''' <summary> collection of NowPlayingItems populated as files are added to mixdown, based on actual mixdown timings and overlap durations. </summary>
        Public PopulatedNowPlayingItems As List(Of MediaNowPlayingItem)

    End Class

#End Region

#Region " MixdownToFile "

  Private WithEvents _MixdownFileCopier As CopyAudioFile
  Private _MixdownToFileParams As MixdownParams

  Private Sub _MixdownFileCopier_AddAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean) Handles _MixdownFileCopier.AddAudioProgressEvent
    With _MixdownToFileParams
      'convert progress percentage to multiline if necessary
      If .Progress IsNot Nothing Then
        If .Progress.MultiLine Then
          .Progress.CurrentActionProgress = percentComplete
        Else
          Dim progress As Single
          ' Maps one item's percentage onto the whole list, clamped to 0..100. Example: 4 items,
          ' item index 1 at 50% gives 100 * (1 + 0.5) / 4 = 37.5. Skipped items still count in the
          ' divisor.
          progress = ToRange(100 * (.CurrentItemIndex + (percentComplete / 100)) / _Items.Count, 0, 100)
          .Progress.CurrentActionProgress = progress
        End If
      End If
    End With
  End Sub

  ''' <summary>
  ''' creates a mixed down wave file of the media list, strings, hook mode, etc. etc.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function MixdownToFile(params As MixdownParams) As Boolean
    EnterMethod()

    If params Is Nothing Then
      ExitMethod("No parameters supplied")
      Return False
    End If

    With params

      'check parameters for mixdown to file
      If .Filename = "" Then
        'error-report: no filename specified
        If Not .SilentMode Then MessageBox.Show("You must specify the filename to mixdown to!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        If .Progress IsNot Nothing Then .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
        ExitMethod("no filename specified")
        Return False
      ElseIf .AudioFormat Is Nothing Then
        'error-report: audio format was not supplied
        If Not .SilentMode Then MessageBox.Show("You must specify the audio format to mixdown to!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        If .Progress IsNot Nothing Then .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
        ExitMethod("No audio format supplied")
        Return False
      ElseIf _Items.Count <= 0 Then 'checks for empty list
        'error-report: the list is empty
        If Not .SilentMode Then MessageBox.Show("There are no items in the list to mixdown!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        If .Progress IsNot Nothing Then .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
        ExitMethod("Empty list")
        Return False
      End If

      ' Kept in a field so the progress handler can reach Progress and CurrentItemIndex.
      _MixdownToFileParams = params

      'delete the existing file
      Try
        ' An existing file is removed first; if that fails, the mixdown stops before any file is
        ' created.
        If IO.File.Exists(.Filename) Then DFSDelete(.Filename)
      Catch ex As Exception
        ReportError($"deleting the existing file '{ .Filename}'", ex, .SilentMode)
        If .Progress IsNot Nothing Then .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
        ExitMethod("Failed to delete file")
        Return False
      End Try

      'create file to mixdown to
      _MixdownFileCopier = New CopyAudioFile
      Dim df As New CopyAudioFile.CreateDestFileParams
      With df
        .DestinationFormat = params.AudioFormat
        .DestFileAttributes = params.DestFileAttributes
      End With
      If .Progress IsNot Nothing Then
        If .Progress.MultiLine Then .Progress.AddAction()
        .Progress.CurrentActionCaption = "Creating file"
      End If
      Dim result = _MixdownFileCopier.CreateDestinationFile(.Filename, df, False) 'No attempt to automatically copy a matching WAV file
      If result <> CopyAudioFile.CopyResultEnum.Success Then
        ' On failure the partial destination is abandoned and the copier dropped, so nothing is
        ' left in an unfinished state.
        _MixdownFileCopier.AbandonDestAudioFile()
        If Not .SilentMode Then ReportError("creating the file to mixdown to", _MixdownFileCopier.GetLastErrorDescription, .SilentMode)
        _MixdownFileCopier = Nothing
        If .Progress IsNot Nothing Then .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
        ExitMethod("Failed to create destination file")
        Return False
      End If
      If .Progress IsNot Nothing AndAlso .Progress.MultiLine Then
        .Progress.CurrentActionProgress = 100
        .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
      End If

      params.PopulatedNowPlayingItems = New List(Of MediaNowPlayingItem)

      'add each file to the mixdown
      For i As Integer = 0 To _Items.Count - 1

        Dim listItem As MediaListItem = _Items(i)
        If listItem Is Nothing Then Continue For

        Dim currentMediaItem As MediaItem = listItem.MediaItem

        ' Only items whose effective type is an audio file (a media list counts as its first item),
        ' with a positive length and content confirmed to exist, are mixed.
        ' Every other item is skipped silently and adds nothing to PopulatedNowPlayingItems.
        If currentMediaItem Is Nothing OrElse Not (currentMediaItem.TotalLength > TimeSpan.Zero And currentMediaItem.EffectiveContentType = MediaItem.ContentTypesEnum.AudioFile And currentMediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes) Then Continue For

        'is actionable item

        .CurrentItemIndex = i

        ' Full items pass these -1 second offsets to AddFile unchanged; only the hook branch
        ' replaces them.
        Dim startOffset As TimeSpan = TimeSpan.FromSeconds(-1)
        Dim endOffset As TimeSpan = TimeSpan.FromSeconds(-1)
        Dim overlap As TimeSpan = TimeSpan.Zero

        Dim length As TimeSpan

        If params.HookMode And currentMediaItem.Hook.HasLength Then

          'setup to add only the item hook
          startOffset = currentMediaItem.Hook.Start
          endOffset = currentMediaItem.Hook.End
          length = endOffset - startOffset
          ' Hooks use the fixed HookOverlap (0.25 seconds by default) instead of an extro overlap.
          overlap = .HookOverlap 'this is the time that the music (full) overlaps the hook
          ' Hooks report no extro length.
          params.ReturnedLastAddedItemExtroLength = TimeSpan.Zero

        Else

          'setup to add only the item main and extro
          'full - add main/music/middle/voicetrack part of the file
          length = currentMediaItem.MediaLength.Length
          ' The overlap is the part of the main section that lies under the extro. Example: main
          ' ends at 3:00 and extro starts at 2:50, giving an overlap of 10 seconds.
          overlap = currentMediaItem.MediaLength.End - currentMediaItem.Extro.Start
          ' This is recorded before the clamp below, so the returned extro length can be negative
          ' while the overlap passed to AddFile never is.
          params.ReturnedLastAddedItemExtroLength = overlap
          If overlap < TimeSpan.Zero Then overlap = TimeSpan.Zero

        End If

        'do actual add
        If .Progress IsNot Nothing Then
          If .Progress.MultiLine Then .Progress.AddAction()
          Dim itemLengthText As String = ""
          ' Example captions: 0.5 seconds gives "<1 second", exactly 1 gives "1 second", and 205
          ' seconds gives "0:03:25".
          Select Case length.TotalSeconds
            Case < 1R
              itemLengthText = "<1 second"
            Case = 1R
              itemLengthText = "1 second"
            Case Else
              itemLengthText = length.ToString("g")
          End Select
          .Progress.CurrentActionCaption = $"Adding {itemLengthText} of {currentMediaItem.ItemTitle}"
        End If


        Dim mixdownTimings As New MediaNowPlayingItem(currentMediaItem)
        ' The start is read before AddFile, so it marks where this item begins in the destination.
        ' The end adds the item's length only.
        mixdownTimings.Start = _MixdownFileCopier.DestinationLength
        mixdownTimings.End = mixdownTimings.Start + length
        params.PopulatedNowPlayingItems.Add(mixdownTimings)

        result = _MixdownFileCopier.AddFile(currentMediaItem.MediaLocation,
                                           startOffset, endOffset, overlap)
        If result <> CopyAudioFile.CopyResultEnum.Success Then
          _MixdownFileCopier.AbandonDestAudioFile()
          If Not .SilentMode Then ReportError($"adding '{currentMediaItem.ToString()}' to the mixed audio", _MixdownFileCopier.GetLastErrorDescription, .SilentMode)
          _MixdownFileCopier = Nothing
          If .Progress IsNot Nothing Then .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
          ExitMethod("Failed to add file")
          Return False
        End If

        If .Progress IsNot Nothing AndAlso .Progress.MultiLine Then
          .Progress.CurrentActionProgress = 100
          .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
        End If
      Next

      ' The destination file is finished only after every item has been added successfully.
      _MixdownFileCopier.FinishDestAudioFile()
      _MixdownFileCopier = Nothing

      If .Progress IsNot Nothing Then .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

    End With

    ExitMethod("Success")
    Return True

  End Function

#End Region

#Region " IDisposable Support "

  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable

  Private _IsDisposing As Boolean

  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Set before anything else so that clearing the items below returns early from the collection
    ' handler, with no recalculation and no ListChangedEvent.
    _IsDisposing = True
    If Not Me.disposedValue Then
      If disposing AndAlso _Items IsNot Nothing Then
        For Each m As Object In _Items
          If m IsNot Nothing Then RemoveHandler DirectCast(m, INotifyPropertyChanged).PropertyChanged, AddressOf _Items_ItemPropertyChangedEvent
        Next
        Me.Items.Clear()
        Me.Items = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
  End Sub
#End Region

End Class
