Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Wraps one MediaItem for display: its titles and length, the station attributes it is shown
''' with (SetMediaItemViewModelFromDatabase fills them) and the colours chosen from custom, category
''' or item type colours. When made to observe changes, a change to the media item refreshes the
''' view.
''' </summary>
Public Class MediaItemViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>True to refresh the view whenever the media item changes (set before the item is assigned).</summary>
    Protected _ObserveChanges As Boolean
    Private _MediaItem As MediaItem

    Public Sub New()
    End Sub

    ''' <param name="observeChanges">True to refresh the view whenever the media item changes.</param>
    Public Sub New(mediaItem As MediaItem, observeChanges As Boolean)
        _ObserveChanges = observeChanges
        Me.MediaItem = mediaItem
    End Sub

    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Set(value As MediaItem)
            If _MediaItem IsNot Nothing AndAlso _ObserveChanges Then RemoveHandler _MediaItem.PropertyChanged, AddressOf MediaItemPropertyChanged
            _MediaItem = value
            If _MediaItem IsNot Nothing AndAlso _ObserveChanges Then AddHandler _MediaItem.PropertyChanged, AddressOf MediaItemPropertyChanged
            NotifyPropertyChanged(Nothing)
        End Set
    End Property

    Private Sub MediaItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged(Nothing)
    End Sub

    Public ReadOnly Property MediaId As Integer
        Get
            Return If(_MediaItem?.MediaId, 0)
        End Get
    End Property

    Public ReadOnly Property ItemTitle As String
        Get
            Return If(_MediaItem?.ItemTitle, "")
        End Get
    End Property

    Public ReadOnly Property ItemSubTitle As String
        Get
            Return If(_MediaItem?.ItemSubTitle, "")
        End Get
    End Property

    Public ReadOnly Property ItemDescription As String
        Get
            Return _MediaItem?.ItemDescription
        End Get
    End Property

    Public ReadOnly Property HasPlayableContent As Boolean
        Get
            Return _MediaItem IsNot Nothing AndAlso _MediaItem.HasPlayableContent
        End Get
    End Property

    ''' <summary>The length shown: minutes and seconds up to the extro, or empty without one.</summary>
    Public ReadOnly Property LengthText As String
        Get
            If _MediaItem Is Nothing OrElse Not _MediaItem.HasLength Then Return ""
            Dim length As TimeSpan = _MediaItem.Extro.Start
            Return $"{CInt(Math.Floor(length.TotalMinutes))}:{length.Seconds:00}"
        End Get
    End Property

    Private _HasOrphanedMedia As Boolean
    ''' <summary>True when media files remain for an item that is no longer in the database.</summary>
    Public Property HasOrphanedMedia As Boolean
        Get
            Return _HasOrphanedMedia
        End Get
        Set(value As Boolean)
            If _HasOrphanedMedia <> value Then
                _HasOrphanedMedia = value
                NotifyPropertyChanged(NameOf(HasOrphanedMedia))
            End If
        End Set
    End Property

#Region "Station details"

    Private _ItemTypeInfo As MyriadItemTypeDetailsClass
    Public Property ItemTypeInfo As MyriadItemTypeDetailsClass
        Get
            Return _ItemTypeInfo
        End Get
        Set(value As MyriadItemTypeDetailsClass)
            _ItemTypeInfo = value
            NotifyColours()
        End Set
    End Property

    Private _CategoryAttribute As StationAttribute
    Public Property CategoryAttribute As StationAttribute
        Get
            Return _CategoryAttribute
        End Get
        Set(value As StationAttribute)
            _CategoryAttribute = value
            NotifyPropertyChanged(NameOf(CategoryAttribute))
            NotifyPropertyChanged(NameOf(CategoryCaption))
            NotifyColours()
        End Set
    End Property

    Public Property SecondCategoryAttribute As StationAttribute
    Public Property TypeAttribute As StationAttribute
    Public Property GenderAttribute As StationAttribute
    Public Property EraAttribute As StationAttribute
    Public Property TagAttributes As List(Of StationAttribute)

    Public ReadOnly Property CategoryCaption As String
        Get
            Return If(_CategoryAttribute?.Description, "")
        End Get
    End Property

#End Region

#Region "Colours"

    Private _UseItemTypeColors As Boolean = True
    Public Property UseItemTypeColors As Boolean
        Get
            Return _UseItemTypeColors
        End Get
        Set(value As Boolean)
            _UseItemTypeColors = value
            NotifyColours()
        End Set
    End Property

    Private _UseCategoryColors As Boolean
    Public Property UseCategoryColors As Boolean
        Get
            Return _UseCategoryColors
        End Get
        Set(value As Boolean)
            _UseCategoryColors = value
            NotifyColours()
        End Set
    End Property

    ''' <summary>The item's own colours first, then its category's, then its item type's.</summary>
    Public ReadOnly Property BackColor As Color
        Get
            If _MediaItem Is Nothing Then Return Colors.LightGray
            If _MediaItem.UseCustomColors Then Return _MediaItem.EffectiveBackColor
            If _UseCategoryColors AndAlso _CategoryAttribute?.BackColor IsNot Nothing Then Return _CategoryAttribute.BackColor.Value
            If _UseItemTypeColors AndAlso _ItemTypeInfo IsNot Nothing Then Return _ItemTypeInfo.BackColor
            Return _MediaItem.BackColor
        End Get
    End Property

    Public ReadOnly Property TextColor As Color
        Get
            If _MediaItem Is Nothing Then Return Colors.Black
            If _MediaItem.UseCustomColors Then Return _MediaItem.EffectiveTextColor
            If _UseItemTypeColors AndAlso _ItemTypeInfo IsNot Nothing Then Return _ItemTypeInfo.TextColor
            Return _MediaItem.TextColor
        End Get
    End Property

    Private Sub NotifyColours()
        NotifyPropertyChanged(NameOf(BackColor))
        NotifyPropertyChanged(NameOf(TextColor))
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return $"{MediaId}: {ItemTitle}"
    End Function

End Class

''' <summary>
''' The media items a view shows, with the one selected. Changing the selection raises
''' SelectedMediaItemChangedEvent.
''' </summary>
Public Class MediaItemsViewModel
    Inherits ObjectModel.ObservableCollection(Of MediaItemViewModel)
    Implements IDisposable

    Public Event SelectedMediaItemChangedEvent(sender As MediaItemsViewModel, selectedItem As MediaItemViewModel)

    Private _SelectedIndex As Integer = -1
    ''' <summary>The selected item's position, or -1 when none is selected.</summary>
    Public Property SelectedIndex As Integer
        Get
            Return _SelectedIndex
        End Get
        Set(value As Integer)
            If value < -1 OrElse value >= Count Then value = -1
            If _SelectedIndex = value Then Return
            _SelectedIndex = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(SelectedIndex)))
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(SelectedItem)))
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(SelectedMediaId)))
            RaiseEvent SelectedMediaItemChangedEvent(Me, SelectedItem)
        End Set
    End Property

    Public Property SelectedItem As MediaItemViewModel
        Get
            Return If(_SelectedIndex >= 0 AndAlso _SelectedIndex < Count, Me(_SelectedIndex), Nothing)
        End Get
        Set(value As MediaItemViewModel)
            SelectedIndex = If(value Is Nothing, -1, IndexOf(value))
        End Set
    End Property

    ''' <summary>The selected item's media id (0 when none); setting it selects the first item with that id.</summary>
    Public Property SelectedMediaId As Integer
        Get
            Return If(SelectedItem?.MediaId, 0)
        End Get
        Set(value As Integer)
            SelectedIndex = IndexOfMediaId(value)
        End Set
    End Property

    ''' <summary>The position of the first item with this media id, or -1.</summary>
    Public Function IndexOfMediaId(mediaId As Integer) As Integer
        For index As Integer = 0 To Count - 1
            If Me(index)?.MediaId = mediaId Then Return index
        Next
        Return -1
    End Function

    Protected Overrides Sub OnCollectionChanged(e As Specialized.NotifyCollectionChangedEventArgs)
        MyBase.OnCollectionChanged(e)
        If _SelectedIndex >= Count Then SelectedIndex = -1
    End Sub

    ''' <summary>Empties the list and drops the selection.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SelectedIndex = -1
        ClearItems()
    End Sub

End Class
