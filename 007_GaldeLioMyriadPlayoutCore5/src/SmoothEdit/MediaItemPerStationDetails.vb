Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace SmoothEdit
''' <summary>
''' A media item as one station sees it: the station (with its settings and its attributes) and the
''' item's category there. Changing the category while the details are not loading marks the item
''' edited (IsEditedChangedFunction).
''' </summary>
Public Class MediaItemPerStationDetails
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>The details are being filled in, so changes are not edits.</summary>
    Public Property IsLoading As Boolean
    Public Property StationInfoViewModel As StationInfoViewModel
    Public Property StationSettings As StationSettings
    ''' <summary>Called with True when the user changes the item for this station.</summary>
    Public Property IsEditedChangedFunction As Action(Of MediaItemPerStationDetails, Boolean)

    Private _AllStationAttributes As List(Of StationAttribute)
    ''' <summary>The station's attributes, by type and number.</summary>
    Public Property AllStationAttributes As List(Of StationAttribute)
        Get
            Return _AllStationAttributes
        End Get
        Set(value As List(Of StationAttribute))
            _AllStationAttributes = value
            NotifyPropertyChanged(NameOf(AllStationAttributes))
            NotifyPropertyChanged(NameOf(Categories))
            NotifyPropertyChanged(NameOf(Category))
        End Set
    End Property

    Private _MediaItem As MediaItem
    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Set(value As MediaItem)
            _MediaItem = value
            NotifyPropertyChanged(NameOf(MediaItem))
            NotifyPropertyChanged(NameOf(Categories))
            NotifyPropertyChanged(NameOf(Category))
        End Set
    End Property

    Private ReadOnly Property StationId As Integer
        Get
            Return If(StationInfoViewModel?.Model?.StationId, 0)
        End Get
    End Property

    ''' <summary>The station's categories for the item's kind.</summary>
    Public ReadOnly Property Categories As List(Of StationAttribute)
        Get
            If _AllStationAttributes Is Nothing OrElse _MediaItem Is Nothing Then Return New List(Of StationAttribute)
            Return _AllStationAttributes.Where(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category AndAlso a.ItemType = _MediaItem.ItemType).ToList
        End Get
    End Property

    ''' <summary>The item's category at the station (Nothing when it has none).</summary>
    Public Property Category As StationAttribute
        Get
            If _MediaItem Is Nothing Then Return Nothing
            Dim number = _MediaItem.GetFirstAttribute(StationId, AttributeTypeInfo.AttributesTypeEnum.Category)
            Return Categories.FirstOrDefault(Function(a) a.AttributeNumber = number)
        End Get
        Set(value As StationAttribute)
            If _MediaItem Is Nothing Then Return
            _MediaItem.SetFirstAttribute(StationId, AttributeTypeInfo.AttributesTypeEnum.Category, If(value?.AttributeNumber, 0))
            NotifyPropertyChanged(NameOf(Category))
            If Not IsLoading Then IsEditedChangedFunction?.Invoke(Me, True)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return $"{StationId}: {StationInfoViewModel?.Model?.StationName}"
    End Function

End Class
End Namespace
