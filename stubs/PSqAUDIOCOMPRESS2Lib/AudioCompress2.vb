' Stand-in for the PSq audio compression COM library (PSqAUDIOCOMPRESS2Lib): encodes interleaved
' 16-bit sample arrays into the byte stream of the output format. Only linear PCM is encoded here
' (with any change of rate and channels, see PcmConverter); the coded formats have no served encoder.
Imports System.Runtime.InteropServices

Namespace PSqAUDIOCOMPRESS2Lib
    Public Enum FormatTypeConstants
        [DEFAULT] = 0
        WAV = 1
        MP2 = 2
        MP3 = 3
        OGG = 4
        RAW = 5
    End Enum

    Public Enum FrequencyConstants
        FQ_8_KHZ = 8000
        FQ_11_KHZ = 11025
        FQ_22_KHZ = 22050
        FQ_44_KHZ = 44100
        FQ_48_KHZ = 48000
    End Enum

    Public Enum ChannelsConstants
        MONO = 1
        STEREO = 2
    End Enum

    Public Enum BitsPerSampleConstants
        BPS_16_BIT = 16
    End Enum

    Public Class AudioCompress2
        Private _ArrayRate As Integer
        Private _ArrayChannels As Integer
        Private _OutputRate As Integer
        Private _OutputChannels As Integer
        Private _Converter As PSqAUDIOFILE2Lib.PcmConverter

        ''' <summary>The rate and channels of the arrays given to EncodeArray.</summary>
        Public Sub SetFormatArray(frequency As FrequencyConstants, channels As ChannelsConstants)
            _ArrayRate = frequency
            _ArrayChannels = channels
        End Sub

        Public Sub SetFormatPCM(frequency As FrequencyConstants, channels As ChannelsConstants, bitsPerSample As BitsPerSampleConstants)
            _OutputRate = frequency
            _OutputChannels = channels
        End Sub

        ''' <summary>Starts a new stream in the output format set before.</summary>
        Public Sub InitEncoder(formatType As FormatTypeConstants)
            If formatType <> FormatTypeConstants.WAV Then Throw New COMException($"No {formatType} encoder is installed", &H80004005)
            If _OutputRate = 0 Then SetFormatPCM(_ArrayRate, _ArrayChannels, BitsPerSampleConstants.BPS_16_BIT)
            _Converter = New PSqAUDIOFILE2Lib.PcmConverter(_ArrayRate, _ArrayChannels, _OutputRate, _OutputChannels)
        End Sub

        ''' <summary>Returns the encoded bytes: little-endian 16-bit samples for PCM.</summary>
        Public Function EncodeArray(samples As Short()) As Byte()
            If _Converter Is Nothing Then Throw New COMException("The encoder was not initialised", &H80004005)
            Dim converted As Short() = _Converter.Convert(samples)
            Dim bytes(converted.Length * 2 - 1) As Byte
            Buffer.BlockCopy(converted, 0, bytes, 0, bytes.Length)
            Return bytes
        End Function
    End Class
End Namespace
