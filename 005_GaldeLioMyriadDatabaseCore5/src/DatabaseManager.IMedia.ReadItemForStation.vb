Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Interface IMedia

    ''' <summary>
    ''' Read a media item as a station sees it (its attributes from that station), from the cache
    ''' when it can be; errors are shown. Returns Nothing on error.
    ''' </summary>
    Function ReadItem(mediaId As Integer, attributesStationId As Integer) As MediaItem

End Interface
