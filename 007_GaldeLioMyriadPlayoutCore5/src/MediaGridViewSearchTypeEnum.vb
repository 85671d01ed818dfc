''' <summary>
''' Three search kinds numbered 0 to 2; the default, zero, is SimilarTitle.
''' </summary>
Public Enum MediaGridViewSearchTypeEnum
    SimilarTitle = 0
    SimilarArtist = 1
    SimilarDescription = 2
End Enum
