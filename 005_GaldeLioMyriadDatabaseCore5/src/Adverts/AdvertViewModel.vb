Namespace Adverts
''' <summary>
''' An advert as listed for editing: the media item view with the advert behind it and whether
''' it would be scheduled.
''' </summary>
Public Class AdvertViewModel
    Inherits MediaItemViewModel

    Public Sub New(advert As Advert)
        MyBase.New(advert?.MediaItem, False)
        Me.Advert = advert
    End Sub

    Public ReadOnly Property Advert As Advert

    Private _SchedulingStatus As SchedulableStatusEnum
    Public Property SchedulingStatus As SchedulableStatusEnum
        Get
            Return _SchedulingStatus
        End Get
        Set(value As SchedulableStatusEnum)
            If Not _SchedulingStatus.Equals(value) Then
                _SchedulingStatus = value
                NotifyPropertyChanged("SchedulingStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' False until SetMediaItemViewModelFromDatabase has found the station's category for the
    ''' advert; an advert without one is held.
    ''' </summary>
    Public ReadOnly Property HasCategoryAttribute As Boolean
        Get
            Return CategoryAttribute IsNot Nothing
        End Get
    End Property
End Class

''' <summary>
''' What Adverts.Storage reads: each Use... switch turns on the filter beside it.
''' </summary>
Public Class ReadAdvertsParams
    Public Property AttributesStationId As Integer
    Public Property AdditionalInfo As GaldeLio.MyriadMediaEngineCore5.MediaItem.AdditionalInfoEnum
    Public Property UseMediaRange As Boolean
    Public Property StartMediaId As Integer
    Public Property EndMediaId As Integer
    Public Property UseAdvertiserName As Boolean
    Public Property AdvertiserName As String
    Public Property UseTitle As Boolean
    Public Property Title As String
    Public Property UseCategory As Boolean
    Public Property CategoryNumber As Integer
    Public Property DateSearchType As AdvertLogDateTimeSelectionEnum = AdvertLogDateTimeSelectionEnum.All
    ''' <summary>
    ''' The range for DateSearchType Custom.
    ''' </summary>
    Public Property StartDateUtc As Date
    Public Property EndDateUtc As Date
End Class
End Namespace
