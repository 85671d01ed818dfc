''' <summary>
''' Six zoom choices numbered 0 to 5 in declaration order, so reordering renumbers them.
''' </summary>
Public Enum SmoothEditZoomModeEnum
    ZoomIn
    ZoomOut
    ZoomSelectionStart
    ZoomSelection
    ZoomSelectionEnd
    ZoomEntire
End Enum
