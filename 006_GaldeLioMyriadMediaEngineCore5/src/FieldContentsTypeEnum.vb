''' <summary>
''' Two-value choice in which Full, being zero, is the default.
''' </summary>
Public Enum FieldContentsTypeEnum
    [Full] = 0
    [DeLocalised] = 1
End Enum
