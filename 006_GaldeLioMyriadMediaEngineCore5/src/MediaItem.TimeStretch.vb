Partial Public Class MediaItem

    ''' <summary>
    ''' What TimeStretchOption holds: not set (the station's rule applies), allowed, or prevented (as
    ''' an importer sets for items that must never be stretched).
    ''' </summary>
    Public Enum TimeStretchOptionsEnum
        OptionNotset = 0
        OptionAllowed = 1
        DisableTimeStretch = 2
    End Enum

End Class
