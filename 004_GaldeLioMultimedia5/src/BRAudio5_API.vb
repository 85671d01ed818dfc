''' <summary>
''' Entry points of the BRAudio5 library: audio file durations, and the convertor that turns files
''' only Media Foundation can read into WAV files.
''' </summary>
Public Module BRAudio5_API

    Public Enum enAAcConvertorFileFormats As Integer
        cffcWaveFile = 0
    End Enum

    Public Enum enAACConvertorState As Integer
        acsClosed = 0
        acsIdle = 1
        acsConverting = 2
        acsConverted = 3
        acsError = 4
    End Enum

    ''' <summary>
    ''' Returned by ConvertFile and by GetDuration; zero is success.
    ''' </summary>
    Public Enum enAACConvertorErrors As Integer
        BR_NO_ERROR = 0
        BR_IO_ERROR = 1
        BR_UNKNOWN_ERROR = 2
        BR_UNSUPPORTED_CHANNELS = 3
        BR_UNSUPPORTED_SAMPLERATE = 4
        BR_UNSUPPORTED_FREQUENCY = 5
        BR_UNSUPPORTED_FORMAT = 6
        BR_INVALID_CONVERTOR = 7
        BR_NO_CONVERTORS_AVAILABLE = 8
    End Enum

    ''' <summary>
    ''' Reads the playing time of an audio file in seconds. Returns 0 on success.
    ''' </summary>
    Public Declare Function GetDuration Lib "BRAudio5.dll" Alias "BRAUD5_GetDuration" (ByVal filename As String, ByRef durationSeconds As Single) As Integer

    ''' <summary>
    ''' Returns a convertor handle above zero, or zero or less when none can be had.
    ''' </summary>
    Public Declare Function CreateConvertor Lib "BRAudio5.dll" Alias "BRAUD5_CreateConvertor" () As Integer

    Public Declare Function CloseConvertor Lib "BRAudio5.dll" Alias "BRAUD5_CloseConvertor" (ByVal convertorHandle As Integer) As Integer

    ''' <summary>
    ''' Starts converting sourceFile into destinationFile in the given format, rate, bits and channels.
    ''' GetState and GetProgress follow the conversion.
    ''' </summary>
    Public Declare Function ConvertFile Lib "BRAudio5.dll" Alias "BRAUD5_ConvertFile" (ByVal convertorHandle As Integer, ByVal sourceFile As String, ByVal destinationFile As String, ByVal fileFormat As enAAcConvertorFileFormats, ByVal sampleRate As Integer, ByVal bitsPerSample As Integer, ByVal channels As Short) As enAACConvertorErrors

    Public Declare Function GetState Lib "BRAudio5.dll" Alias "BRAUD5_GetState" (ByVal convertorHandle As Integer, ByRef state As enAACConvertorState) As Integer

    ''' <summary>
    ''' Percent done, 0 to 100.
    ''' </summary>
    Public Declare Function GetProgress Lib "BRAudio5.dll" Alias "BRAUD5_GetProgress" (ByVal convertorHandle As Integer, ByRef percentDone As Double) As Integer

End Module
