' Stand-in for the IAudioFile2 interface of the PSq audio file COM library.
Namespace PSqAUDIOFILE2Lib
    Public Interface IAudioFile2
        Sub OpenFile(filename As String, formatType As FormatTypeConstants, flags As FlagOpen)
        ReadOnly Property Duration As Integer
        Sub CloseFile()
    End Interface
End Namespace
