' Stand-in for the LAME mp3 encoder settings object of the PSq audio file COM library.
Namespace PSqAUDIOFILE2Lib
    Public Class AudioFile2LameEnc
        Public Property Frequency As FrequencyConstants
        Public Property Bitrate As BitrateConstants
        Public Property Channels As ChannelsConstants
    End Class
End Namespace
