''' <summary>
''' The kinds of folder a media item's files are found in.
''' </summary>
Public Class DataLocations

    Public Enum LocationTypeEnum
        ''' <summary>The item's media folder, by the additional media location that covers its id.</summary>
        Media
        ''' <summary>The item's folder in the main media location.</summary>
        Main
        ''' <summary>The local cache's media folder for this profile.</summary>
        Local
        ''' <summary>The item's folder in the local cache.</summary>
        LocalCache
        ''' <summary>Where the media files are managed (written and deleted).</summary>
        ManageMediaLocation
        ''' <summary>Where the images are managed (written and deleted).</summary>
        ManageImageLocation
    End Enum

End Class
