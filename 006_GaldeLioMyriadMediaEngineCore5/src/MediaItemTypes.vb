''' <summary>
''' A subset of MyriadItemTypes, with the same number for each member.
''' </summary>
Public Enum MediaItemTypes
    <ComponentModel.Description("Basic item")> BasicMediaItem = 2
    Link = 3
    Advert = 4
    Song = 7
    <ComponentModel.Description("Voice link")> VoiceLink = 9
    <ComponentModel.Description("News item")> NewsMedia = 42
End Enum
