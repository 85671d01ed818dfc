Imports GaldeLio.MyriadMediaEngineCore5

Namespace Adverts
''' <summary>
''' An advert: its media item, the advertiser (the item's first artist) and its booking lines
''' (one or more per station) as Adverts.Storage reads them.
''' </summary>
<DebuggerDisplay("{MediaId} {MediaItem.ItemTitle}")>
Public Class Advert
    Public Property MediaId As Integer
    Public Property MediaItem As MediaItem
    Public Property Advertiser As Advertiser
    ''' <summary>
    ''' Ordered by start date when read from the database; Nothing when reading them failed.
    ''' </summary>
    Public Property Lines As New List(Of AdvertLine)
End Class

''' <summary>
''' Advertisers are not stored on their own: they are the artists of advert media items.
''' </summary>
<DebuggerDisplay("{AdvertiserInfo.ArtistId} {AdvertiserInfo.ArtistName}")>
Public Class Advertiser
    Public Property AdvertiserInfo As New ArtistInfo
End Class
End Namespace
