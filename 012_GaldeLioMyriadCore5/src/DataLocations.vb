''' <summary>
''' The kinds of folder a media item's files are found in.
''' </summary>
Public Class DataLocations

    Public Enum LocationTypeEnum
        ''' <summary>The item's folder in the media location that covers its id.</summary>
        Main = 0
        Primary = Main
        AudioPath = Main
        ''' <summary>Where the media files are managed (written and deleted).</summary>
        ManageMediaLocation = Main
        ''' <summary>The media location that covers an id (SharedSettings.GetMediaItemBaseLocation).</summary>
        Media = 1
        ''' <summary>The local cache's media folder for this profile.</summary>
        Local = 2
        LocalCache = Local
        ''' <summary>Where the originals of imported files are kept (the media location itself).</summary>
        Original = 3
        LocationTypeOriginals = Original
        ''' <summary>Where an item's images are kept.</summary>
        [Private] = 4
        ManageImageLocation = [Private]
        ''' <summary>Every folder an item has files in.</summary>
        All = 5
    End Enum

End Class
