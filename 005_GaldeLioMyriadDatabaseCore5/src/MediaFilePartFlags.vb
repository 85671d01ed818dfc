''' <summary>The parts of a media item's audio a file may hold: its intro, its body and its extro.</summary>
<Flags>
Public Enum MediaFilePartFlags
    None = 0
    Intro = 1 << 0
    Body = 1 << 1
    Extro = 1 << 2
End Enum
