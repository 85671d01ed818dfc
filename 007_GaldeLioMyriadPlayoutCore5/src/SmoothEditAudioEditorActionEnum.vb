''' <summary>
''' Represents the actions that can be taken against the MedialEngineSmoothApplication running in editor mode
''' </summary>
Public Enum SmoothEditAudioEditorActionEnum
    ''' <summary>
    ''' No explicit values, so members number from 0 in declaration order. Inserting a member
    ''' mid-list renumbers every member after it.
    ''' </summary>
    SelectAll
    Undo
    Redo
    Cut
    Copy
    CopyToClipboard
    Paste
    MixPaste
    PasteFromClipboard
    InsertFile
    MixInsertFile
    InsertPad
    MixInsertPad
    InsertMedia
    MixInsertMedia
    Trim
    Delete
    Clear
    ExportSelectionToWav
    ExportSelectionToMediaItem
    ExportSelectionToPad
    Timestretch
    PitchShift
    DeleteSilence
    InsertSilence
    InsertWhiteNoise
    Vibrato
    Expand
    Delay
    Flanger
    Chorus
    Telephone
    Compress
    Reverse
    FadeIn
    FadeOut
    Amplify
    Normalise
    RMSNormalise
End Enum
