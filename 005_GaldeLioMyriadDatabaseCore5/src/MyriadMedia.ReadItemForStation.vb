Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia

    ''' <summary>
    ''' Reads with no additional info, passing True and False for the overload's two remaining
    ''' flags.
    ''' </summary>
    Public Function ReadItem(mediaId As Integer, attributesStationId As Integer) As MediaItem Implements IMedia.ReadItem
        Return ReadItem(mediaId, attributesStationId, MediaItem.AdditionalInfoEnum.None, True, False)
    End Function

End Class
