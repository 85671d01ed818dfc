Namespace Media

    ''' <summary>
    ''' Metadata that comes with a media file from outside the library.
    ''' </summary>
    Public Class MediaMetadata

        ''' <summary>
        ''' The layout of a cue sheet (.cue) beside an imported file, known from its first line.
        ''' </summary>
        Public Enum CueSheetTypeEnum
            ''' <summary>Not known yet (no line read).</summary>
            Unknown = 0
            ''' <summary>Written by the audio editor: ITEM entries, each with its own fields.</summary>
            MyriadAudioEditor = 1
            ''' <summary>A standard cue sheet: TRACK entries with their INDEX times.</summary>
            Track = 2
            ''' <summary>Bare INDEX entries.</summary>
            Index = 3
        End Enum

    End Class

End Namespace
