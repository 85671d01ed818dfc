' Stand-in for the constants of the PSq audio file COM library (PSqAUDIOFILE2Lib): the values the
' callers pass. Rates, bitrates and channels are their plain numbers.
Namespace PSqAUDIOFILE2Lib
    Public Enum FormatTypeConstants
        [DEFAULT] = 0
        WAV = 1
        MP2 = 2
        MP3 = 3
        OGG = 4
    End Enum

    Public Enum FlagOpen
        READ = 0
        WRITE = 1
    End Enum

    Public Enum FileSeekConstants
        BEGIN_POS = 0
        CURRENT_POS = 1
        END_POS = 2
    End Enum

    Public Enum FrequencyConstants
        FQ_8_KHZ = 8000
        FQ_11_KHZ = 11025
        FQ_22_KHZ = 22050
        FQ_32_KHZ = 32000
        FQ_44_KHZ = 44100
        FQ_48_KHZ = 48000
    End Enum

    Public Enum ChannelsConstants
        MONO = 1
        STEREO = 2
    End Enum

    Public Enum BitsPerSampleConstants
        BPS_8_BIT = 8
        BPS_16_BIT = 16
        BPS_24_BIT = 24
    End Enum

    Public Enum BitrateConstants
        BR_NONE = 0
    End Enum
End Namespace
