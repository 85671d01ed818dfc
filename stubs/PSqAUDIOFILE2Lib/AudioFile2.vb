' Stand-in for the AudioFile2 object of the PSq audio file COM library: opens, reads, seeks, creates
' and writes audio files as interleaved 16-bit sample arrays. WAV files (PCM or float) are read and
' written through NAudio; the coded formats (mp2, mp3, Ogg Vorbis, IMA ADPCM) have no served encoder
' or decoder here, so opening or creating one fails like a missing codec.
Imports System.Runtime.InteropServices
Imports NAudio.Wave

Namespace PSqAUDIOFILE2Lib
    Public Class AudioFile2
        Implements IAudioFile2

        Private Const E_FAIL As Integer = &H80004005
        Private _Reader As WaveFileReader
        Private _ReaderSamples As ISampleProvider
        Private _Writer As WaveFileWriter
        ' The format of the open file, or the one set for the next CreateFile.
        Private _FileFormat As WaveFormat
        Private _CodedFormatName As String = ""
        Private _ArrayRate As Integer
        Private _ArrayChannels As Integer
        Private _Converter As PcmConverter
        Private _Frames As Long

        Public Property WmaFormatEnabled As Boolean
        Public ReadOnly Property LastErrorNum As Integer
        ''' <summary>0 when no file is open, 1 while one is open for reading and 2 for writing.</summary>
        Public ReadOnly Property Status As Integer

        Public ReadOnly Property Frequency As FrequencyConstants
            Get
                Return If(_FileFormat Is Nothing, 0, _FileFormat.SampleRate)
            End Get
        End Property

        Public ReadOnly Property nChannels As ChannelsConstants
            Get
                Return If(_FileFormat Is Nothing, 0, _FileFormat.Channels)
            End Get
        End Property

        Public ReadOnly Property BitsPerSample As Integer
            Get
                Return If(_FileFormat Is Nothing, 0, _FileFormat.BitsPerSample)
            End Get
        End Property

        Public ReadOnly Property FormatTag As Integer
            Get
                Return If(_FileFormat Is Nothing, 0, CInt(_FileFormat.Encoding))
            End Get
        End Property

        ''' <summary>Bits per second.</summary>
        Public ReadOnly Property Bitrate As Integer
            Get
                Return If(_FileFormat Is Nothing, 0, _FileFormat.AverageBytesPerSecond * 8)
            End Get
        End Property

        ''' <summary>Frames in the file read, or written so far.</summary>
        Public ReadOnly Property nSamples As Integer
            Get
                Return CInt(_Frames)
            End Get
        End Property

        ''' <summary>Milliseconds.</summary>
        Public ReadOnly Property Duration As Integer Implements IAudioFile2.Duration
            Get
                If _FileFormat Is Nothing OrElse _FileFormat.SampleRate = 0 Then Return 0
                Return CInt(_Frames * 1000L \ _FileFormat.SampleRate)
            End Get
        End Property

        ''' <summary>
        ''' This stub ignores formatType and flags, and always opens the file as WAV through NAudio,
        ''' taking the rate, channels and bits per sample from the file's own header.
        ''' </summary>
        Public Sub OpenFile(filename As String, formatType As FormatTypeConstants, flags As FlagOpen) Implements IAudioFile2.OpenFile
            CloseFile()
            Try
                _Reader = New WaveFileReader(filename)
                _ReaderSamples = _Reader.ToSampleProvider()
            Catch ex As Exception
                _Reader?.Dispose()
                _Reader = Nothing
                Fail($"The file '{filename}' could not be opened: {ex.Message}")
            End Try
            _FileFormat = _Reader.WaveFormat
            _Frames = _Reader.SampleCount
            _ArrayRate = _FileFormat.SampleRate
            _ArrayChannels = _FileFormat.Channels
            _Converter = Nothing
            _Status = 1
            _LastErrorNum = 0
        End Sub

        ''' <summary>Sets the rate and channels of the arrays given to WriteFile and returned by ReadFile.</summary>
        Public Sub SetFormatArray(frequency As FrequencyConstants, channels As ChannelsConstants)
            _ArrayRate = frequency
            _ArrayChannels = channels
            _Converter = Nothing
        End Sub

        Public Sub SetFormatPCM(frequency As FrequencyConstants, channels As ChannelsConstants, bitsPerSample As BitsPerSampleConstants)
            _FileFormat = New WaveFormat(CInt(frequency), If(bitsPerSample <= 0, 16, CInt(bitsPerSample)), CInt(channels))
            _CodedFormatName = ""
        End Sub

        Public Sub SetFormatLikeSample(sampleFilename As String)
            Using sample As New WaveFileReader(sampleFilename)
                _FileFormat = sample.WaveFormat
            End Using
            _CodedFormatName = If(_FileFormat.Encoding = WaveFormatEncoding.Pcm OrElse _FileFormat.Encoding = WaveFormatEncoding.IeeeFloat, "", _FileFormat.Encoding.ToString())
        End Sub

        ''' <summary>
        ''' This stub ignores frequency, bitrate and channels, as SetFormatMP3Ex and
        ''' SetFormatOggVorbis ignore their arguments. It only records the format name and leaves
        ''' _FileFormat unchanged, so the next CreateFile throws.
        ''' </summary>
        Public Sub SetFormatMP2(frequency As FrequencyConstants, bitrate As Integer, channels As ChannelsConstants)
            _CodedFormatName = "MPEG Layer 2"
        End Sub

        Public Sub SetFormatMP3Ex(lameSettings As AudioFile2LameEnc)
            _CodedFormatName = "MPEG Layer 3"
        End Sub

        Public Sub SetFormatOggVorbis(frequency As FrequencyConstants, channels As ChannelsConstants, bitrate As Integer, minimumBitrate As BitrateConstants, maximumBitrate As BitrateConstants, quality As Integer)
            _CodedFormatName = "Ogg Vorbis"
        End Sub

        ''' <summary>
        ''' Both availability checks always return False in this stub, whatever the arguments, which
        ''' matches CreateFile refusing every coded format.
        ''' </summary>
        Public Function IsFormatMpegAvailable(frequency As FrequencyConstants, bitrate As Integer, channels As ChannelsConstants) As Boolean
            Return False
        End Function

        Public Function IsFormatOggVorbisAvailable(frequency As FrequencyConstants, channels As ChannelsConstants, bitrate As Integer, minimumBitrate As BitrateConstants, maximumBitrate As BitrateConstants) As Boolean
            Return False
        End Function

        Public Sub CreateFile(filename As String, formatType As FormatTypeConstants)
            CloseFile()
            If _CodedFormatName > "" Then Fail($"No {_CodedFormatName} encoder is installed to create '{filename}'")
            If _FileFormat Is Nothing OrElse formatType = FormatTypeConstants.DEFAULT Then Fail($"No format was set to create '{filename}'")
            Try
                _Writer = New WaveFileWriter(filename, _FileFormat)
            Catch ex As Exception
                Fail($"The file '{filename}' could not be created: {ex.Message}")
            End Try
            _Frames = 0
            If _ArrayRate = 0 Then SetFormatArray(_FileFormat.SampleRate, _FileFormat.Channels)
            _Status = 2
            _LastErrorNum = 0
        End Sub

        Public Sub WriteFile(samples As Short())
            If _Writer Is Nothing Then Fail("No file is open for writing")
            Dim fileSamples As Short() = ToFileLayout(samples)
            _Writer.WriteSamples(fileSamples, 0, fileSamples.Length)
            _Frames += fileSamples.Length \ _FileFormat.Channels
        End Sub

        ''' <summary>Reads up to numberSamples frames; an empty array at the end of the file.</summary>
        Public Function ReadFile(numberSamples As Integer) As Short()
            If _Reader Is Nothing Then Fail("No file is open for reading")
            Dim buffer(Math.Max(0, numberSamples) * _FileFormat.Channels - 1) As Single
            Dim read As Integer = 0
            Do While read < buffer.Length
                Dim count As Integer = _ReaderSamples.Read(buffer, read, buffer.Length - read)
                If count <= 0 Then Exit Do
                read += count
            Loop
            Dim fileSamples As Short() = PcmConverter.ToShorts(buffer, read)
            If _ArrayRate = _FileFormat.SampleRate AndAlso _ArrayChannels = _FileFormat.Channels Then Return fileSamples
            If _Converter Is Nothing Then _Converter = New PcmConverter(_FileFormat.SampleRate, _FileFormat.Channels, _ArrayRate, _ArrayChannels)
            Return _Converter.Convert(fileSamples)
        End Function

        ''' <summary>Moves the read position to a frame.</summary>
        Public Sub SeekFile(position As Integer, origin As FileSeekConstants)
            If _Reader Is Nothing Then Fail("No file is open for reading")
            Dim frame As Long = position
            If origin = FileSeekConstants.CURRENT_POS Then frame += _Reader.Position \ _FileFormat.BlockAlign
            If origin = FileSeekConstants.END_POS Then frame += _Frames
            _Reader.Position = Math.Max(0, Math.Min(frame, _Frames)) * _FileFormat.BlockAlign
            _Converter = Nothing
        End Sub

        Public Sub CloseFile() Implements IAudioFile2.CloseFile
            _Writer?.Dispose()
            _Writer = Nothing
            _Reader?.Dispose()
            _Reader = Nothing
            _ReaderSamples = Nothing
            _Status = 0
        End Sub

        Private Function ToFileLayout(samples As Short()) As Short()
            If _ArrayRate = _FileFormat.SampleRate AndAlso _ArrayChannels = _FileFormat.Channels Then Return samples
            If _Converter Is Nothing Then _Converter = New PcmConverter(_ArrayRate, _ArrayChannels, _FileFormat.SampleRate, _FileFormat.Channels)
            Return _Converter.Convert(samples)
        End Function

        Private Sub Fail(message As String)
            _LastErrorNum = E_FAIL
            Throw New COMException(message, E_FAIL)
        End Sub
    End Class
End Namespace
