''' <summary>
''' What a media item's TimeStretchOption holds for the smooth editor's time stretch switch: not set
''' (the station's rule applies) or allowed. (An importer that prevents stretching stores -1.)
''' </summary>
Public Enum TimeStretchOptions
    OptionNotset = 0
    OptionAllowed = 1
End Enum
