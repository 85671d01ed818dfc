''' <summary>
''' Type of items used by MyriadMediaEngine
''' </summary>
Public Enum MyriadItemTypes
    ''' <summary>
    '''     Missing item type
    ''' </summary>
    Empty = 0
    ''' <summary>
    '''     Fixed Time
    ''' </summary>
    <ComponentModel.Description("Absolute time")> AbsoluteTime = 1
    ''' <summary>
    '''     Media
    ''' </summary>
    <ComponentModel.Description("Basic Media item")> BasicMediaItem = 2
    ''' <summary>
    ''' Numbers 2, 3, 4, 7, 9 and 42 are repeated in MediaItemTypes. Changing one here breaks any
    ''' cast by value between the two enums.
    ''' </summary>
    Link = 3
    Advert = 4
    ''' <summary>
    '''     DataPool control
    ''' </summary>
    Hardware = 5
    ''' <summary>
    '''     Clock Rules
    ''' </summary>
    ClockRule = 6
    Song = 7
    Script = 8
    <ComponentModel.Description("Voice link")> VoiceLink = 9
    ''' <summary>
    ''' Values skip 10 and 12, so numbers are fixed identifiers, not positions. New members need an
    ''' unused number, and existing numbers must not be reassigned.
    ''' </summary>
    Command = 11
    ''' <summary>
    '''     Split group control
    ''' </summary>
    <ComponentModel.Description("Split group")> SplitGroup = 13
    ''' <summary>
    '''     Split advert break control
    ''' </summary>
    <ComponentModel.Description("Split advert break")> SplitAdvert = 14
    AutoHook = 21
    ''' <summary>
    '''     Timed Interruption
    ''' </summary>
    <ComponentModel.Description("Soft time")> SoftTime = 25
    ''' <summary>
    '''     Reset time
    ''' </summary>
    <ComponentModel.Description("Reset time")> ResetTime = 31
    ''' <summary>
    '''     A range of items scheduled by clock rules
    ''' </summary>
    Clock = 32
    ''' <summary>
    ''' The news types share the 40s band.
    ''' </summary>
    <ComponentModel.Description("News story")> NewsStory = 41
    <ComponentModel.Description("News media item")> NewsMedia = 42
    <ComponentModel.Description("News bulletin")> NewsBulletin = 43
    ''' <summary>
    ''' For items that display text on screen while playing
    ''' </summary>
    ''' <remarks>Setrec only. Added at version 3.09</remarks>
    Social = 51
    ''' <summary>
    ''' Used to indicate when the next hour starts
    ''' </summary>
    ''' <remarks>Not an editable item</remarks>
    <ComponentModel.Description("Hour start")> HourStart = 98
End Enum
