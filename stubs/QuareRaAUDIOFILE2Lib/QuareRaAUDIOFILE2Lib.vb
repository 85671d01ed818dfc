' Stand-in for the QuareRa audio file COM library (QuareRaAUDIOFILE2Lib): the same audio file object
' as the PSq library's stand-in, opened with this library's own constants.
Namespace QuareRaAUDIOFILE2Lib
    Public Enum FormatTypeConstants
        [DEFAULT] = 0
        WAV = 1
    End Enum

    Public Enum FlagOpen
        READ = 0
    End Enum

    Public Interface IAudioFile2
        Sub OpenFile(filename As String, formatType As FormatTypeConstants, flags As FlagOpen)
    End Interface

    Public Class AudioFile2
        Inherits PSqAUDIOFILE2Lib.AudioFile2
        Implements IAudioFile2

        Public Overloads Sub OpenFile(filename As String, formatType As FormatTypeConstants, flags As FlagOpen) Implements IAudioFile2.OpenFile
            MyBase.OpenFile(filename, CType(formatType, PSqAUDIOFILE2Lib.FormatTypeConstants), CType(flags, PSqAUDIOFILE2Lib.FlagOpen))
        End Sub
    End Class
End Namespace
