Imports GaldeLio.Multimedia5
Imports GaldeLio.Multimedia5.OpusAudio
Imports NAudio.Wave

''' <summary>Generated test tones, written as 16-bit PCM WAV files in a folder of their own.</summary>
Public Class ToneFiles
    Implements IDisposable

    ''' <summary>
    ''' Each ToneFiles instance gets its own folder named by a new GUID. The tests of one class
    ''' share the fixture, so each test uses file names of its own.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "GaldeLioAudioTests", Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>A sine tone at amplitude (0 to 1 of full scale) on every channel.</summary>
    Public Function Tone(name As String, seconds As Double, Optional amplitude As Double = 0.25, Optional frequency As Double = 440,
                         Optional rate As Integer = 44100, Optional channels As Integer = 2) As String
        Dim filename As String = Path.Combine(Folder, name)
        Using writer As New WaveFileWriter(filename, New WaveFormat(rate, 16, channels))
            ' For example, a 3 s tone at 44100 Hz has 132300 frames, and in stereo that is 264600
            ' interleaved samples.
            Dim frames As Integer = CInt(seconds * rate)
            Dim samples(frames * channels - 1) As Short
            For frame As Integer = 0 To frames - 1
                For channel As Integer = 0 To channels - 1
                    ' The same value goes to every channel of a frame, and the samples are stored
                    ' frame by frame. An amplitude of 0.25 gives a peak of about 8192.
                    samples(frame * channels + channel) = CShort(amplitude * 32767 * Math.Sin(2 * Math.PI * frequency * frame / rate))
                Next
            Next
            writer.WriteSamples(samples, 0, samples.Length)
        End Using
        Return filename
    End Function

    Public Function PathOf(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Shared Function ReadSamples(filename As String) As Short()
        Using reader As New WaveFileReader(filename)
            ' The reader's Length is the size of the data in bytes. The bytes are then
            ' reinterpreted as 16-bit samples, which holds for the 16-bit PCM files that Tone
            ' writes.
            Dim bytes(CInt(reader.Length) - 1) As Byte
            reader.Read(bytes, 0, bytes.Length)
            Dim samples(bytes.Length \ 2 - 1) As Short
            Buffer.BlockCopy(bytes, 0, samples, 0, bytes.Length)
            Return samples
        End Using
    End Function

    Public Shared Function Peak(samples As Short()) As Double
        ' Each sample is widened to Integer before Math.Abs, because Abs of -32768 as a Short
        ' would overflow. Dividing by 32767 means -32768 gives a little over 1. An empty array
        ' makes Max throw.
        Return samples.Max(Function(s) Math.Abs(CInt(s))) / 32767.0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' An IOException, for example from a file that is still open, is swallowed so that
            ' teardown does not fail the tests.
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

Public Class CopyAudioFileTests
    Implements IClassFixture(Of ToneFiles)
    Private ReadOnly _Files As ToneFiles

    Public Sub New(files As ToneFiles)
        _Files = files
    End Sub

    <Fact>
    Public Sub CopyTrimsAndNormalisesAWav()
        Dim source As String = _Files.Tone("copy-source.wav", 3, 0.25)
        Dim destination As String = _Files.PathOf("copy-dest.wav")
        Dim copier As New CopyAudioFile With {.Normalise = True, .NormalisePercentage = 90}
        ' The copy keeps the span from 1 s to 2.5 s of the 3 s source, which is 1.5 s.
        Dim params As New CopyAudioFile.CopyAudioFileParams With {.StartTime = TimeSpan.FromSeconds(1), .EndTime = TimeSpan.FromSeconds(2.5)}

        ' This normalising copy is expected to return Success, whereas the plain conversion test
        ' below expects OK.
        Assert.Equal(CopyAudioFile.CopyResultEnum.Success, copier.CopyAudioFile(source, destination, params, True))

        Dim copied As Short() = ToneFiles.ReadSamples(destination)
        ' 1.5 s × 44100 frames × 2 channels gives 132300 samples.
        Assert.Equal(CInt(1.5 * 44100 * 2), copied.Length)
        ' Normalising to 90 percent should lift the source peak of 0.25 to about 0.9.
        Assert.InRange(ToneFiles.Peak(copied), 0.86, 0.95)
        ' The accepted range is centred on 360, which is one hundred times the 3.6 gain from 0.25
        ' to 0.9.
        Assert.InRange(copier.CurrentItemScaleFactor, 340, 380)
    End Sub

    <Fact>
    Public Sub CopyIntoAnotherRateAndChannelCountConverts()
        Dim source As String = _Files.Tone("convert-source.wav", 1, 0.5, rate:=22050, channels:=1)
        Dim destination As String = _Files.PathOf("convert-dest.wav")
        ' The destination is 44.1 kHz stereo WAV, so it differs from the 22050 Hz mono source in
        ' both rate and channel count.
        Dim params As New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = New AudioFormat(AudioFormat.FormatTypeEnum.Wav, AudioFormat.SamplerateEnum.FQ_44_KHZ, AudioFormat.ChannelsEnum.Stereo)}

        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, New CopyAudioFile().CopyAudioFile(source, destination, params, True))

        Dim format As AudioFormat = AudioFormat.ReadFromAudioFile(destination)
        Assert.Equal(AudioFormat.SamplerateEnum.FQ_44_KHZ, format.SampleRate)
        Assert.Equal(AudioFormat.ChannelsEnum.Stereo, format.Channels)
        ' After resampling, the length must still be 1 s, within 0.02 s either way.
        Assert.InRange(Multimedia5Shared.ReadAudioFileLength(destination).TotalSeconds, 0.98, 1.02)
    End Sub

    <Fact>
    Public Sub CopyRefusesBadSourcesAndRanges()
        Dim copier As New CopyAudioFile
        Dim destination As String = _Files.PathOf("refused.wav")
        ' A source file that does not exist gives InvalidSourceFile, even though the parameters
        ' are Nothing.
        Assert.Equal(CopyAudioFile.CopyResultEnum.InvalidSourceFile, copier.CopyAudioFile(_Files.PathOf("missing.wav"), destination, Nothing, True))

        ' A file no reader opens goes to the Media Foundation convertor first, which refuses it.
        Dim notAudio As String = _Files.PathOf("not-audio.wav")
        File.WriteAllText(notAudio, "this is not a wave file")
        Assert.Equal(CopyAudioFile.CopyResultEnum.InvalidSourceFile, copier.CopyAudioFile(notAudio, destination, Nothing, True))

        Dim source As String = _Files.Tone("range-source.wav", 1)
        ' The start time here is later than the end time.
        Dim backwards As New CopyAudioFile.CopyAudioFileParams With {.StartTime = TimeSpan.FromSeconds(0.8), .EndTime = TimeSpan.FromSeconds(0.2)}
        Assert.Equal(CopyAudioFile.CopyResultEnum.StartLaterThanEnd, copier.CopyAudioFile(source, destination, backwards, True))
        ' A refused range must leave no destination file behind.
        Assert.False(File.Exists(destination))

        Dim toMp3 As New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = New AudioFormat(AudioFormat.FormatTypeEnum.Mp3, AudioFormat.SamplerateEnum.FQ_44_KHZ, AudioFormat.ChannelsEnum.Stereo, AudioFormat.BitRateEnum.Br128Kbps)}
        ' In this test, an MP3 destination with these settings is refused with OpenDestFileFail.
        Assert.Equal(CopyAudioFile.CopyResultEnum.OpenDestFileFail, copier.CopyAudioFile(source, _Files.PathOf("refused.mp3"), toMp3, True))
    End Sub

    <Fact>
    Public Sub AssemblesAFileFromTwo()
        Dim first As String = _Files.Tone("first.wav", 1, 0.2, 440)
        Dim second As String = _Files.Tone("second.wav", 0.5, 0.3, 660)
        Dim destination As String = _Files.PathOf("assembled.wav")
        Dim assembler As New CopyAudioFile
        ' A default AudioFormat is used. Because the assembled samples are compared exactly with
        ' the sources, this default must hold the same 16-bit 44.1 kHz stereo layout that Tone
        ' writes.
        Dim params As New CopyAudioFile.CreateDestFileParams With {.DestinationFormat = New AudioFormat()}

        ' The order of calls is CreateDestinationFile, then one AddFile per source, then
        ' FinishDestAudioFile. The destination is read only after that last call.
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.CreateDestinationFile(destination, params, True))
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.AddFile(first))
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.AddFile(second))
        File.WriteAllText(_Files.PathOf("not-audio-either.wav"), "no wave here")
        ' A source that cannot be opened gives OpenSourceFileFail and adds nothing. The assembled
        ' samples below still equal just the two tones.
        Assert.Equal(CopyAudioFile.CopyResultEnum.OpenSourceFileFail, assembler.AddFile(_Files.PathOf("not-audio-either.wav")))
        assembler.FinishDestAudioFile()

        Dim assembled As Short() = ToneFiles.ReadSamples(destination)
        Dim expected As Short() = ToneFiles.ReadSamples(first).Concat(ToneFiles.ReadSamples(second)).ToArray()
        ' The two tones must be joined sample for sample, with no gain change, gap or overlap.
        Assert.Equal(expected, assembled)
        ' The destination length is 1 s plus 0.5 s.
        Assert.InRange(assembler.DestinationLength.TotalSeconds, 1.49, 1.51)
    End Sub

    <Fact>
    Public Sub RetainedTailIsMixedIntoTheNextFile()
        Dim first As String = _Files.Tone("tail-first.wav", 1, 0.2)
        Dim second As String = _Files.Tone("tail-second.wav", 1, 0.2)
        Dim destination As String = _Files.PathOf("overlapped.wav")
        Dim assembler As New CopyAudioFile With {.MixVolume = 100}

        assembler.CreateDestinationFile(destination, New CopyAudioFile.CreateDestFileParams With {.DestinationFormat = New AudioFormat()}, True)
        ' The second argument of 0.5 s makes the last half second of this file overlap the start
        ' of the next one, as the length checked below shows.
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.AddFile(first, TimeSpan.FromSeconds(0.5)))
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.AddFile(second))
        assembler.FinishDestAudioFile()

        Dim overlapped As Short() = ToneFiles.ReadSamples(destination)
        ' 1 s plus 1 s, less the 0.5 s overlap, gives 1.5 s or 132300 samples. The overlap runs
        ' from 0.5 s to 1 s, which is interleaved samples 44100 to 88199. At 0.5 s the first tone
        ' has done exactly 220 cycles of 440 Hz, so it meets the second tone in phase, and 0.2
        ' plus 0.2 gives about 0.4.
        Assert.Equal(CInt(1.5 * 44100 * 2), overlapped.Length)
        ' The same tone in phase is added to itself where the two files overlap.
        Assert.InRange(ToneFiles.Peak(overlapped.Skip(44100).Take(44100).ToArray()), 0.38, 0.41)
        ' From 1 s onward only the second file plays, so the peak falls back to its own 0.2.
        Assert.InRange(ToneFiles.Peak(overlapped.Skip(2 * 44100).ToArray()), 0.19, 0.21)
    End Sub

    <Fact>
    Public Sub AssemblingMonoAddsNoStraySample()
        Dim tone As String = _Files.Tone("mono.wav", 0.5, channels:=1)
        Dim destination As String = _Files.PathOf("mono-assembled.wav")
        Dim assembler As New CopyAudioFile
        Dim params As New CopyAudioFile.CreateDestFileParams With {.DestinationFormat = New AudioFormat(AudioFormat.FormatTypeEnum.Wav, AudioFormat.SamplerateEnum.FQ_44_KHZ, AudioFormat.ChannelsEnum.Mono)}

        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.CreateDestinationFile(destination, params, True))
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.AddFile(tone))
        assembler.FinishDestAudioFile()

        ' 0.5 s of mono is 22050 samples, and the destination must hold exactly those, with
        ' nothing added at the end.
        Assert.Equal(ToneFiles.ReadSamples(tone), ToneFiles.ReadSamples(destination))
    End Sub

    <Fact>
    Public Sub ANewDestinationGetsNoTailRetainedForTheLastOne()
        Dim first As String = _Files.Tone("reuse-first.wav", 1, 0.2)
        Dim second As String = _Files.Tone("reuse-second.wav", 0.5, 0.3, 660)
        Dim destination As String = _Files.PathOf("reuse-second-dest.wav")
        Dim assembler As New CopyAudioFile

        assembler.CreateDestinationFile(_Files.PathOf("reuse-first-dest.wav"), New CopyAudioFile.CreateDestFileParams With {.DestinationFormat = New AudioFormat()}, True)
        ' The half-second overlap is requested on the first destination, and that destination is
        ' then finished.
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.AddFile(first, TimeSpan.FromSeconds(0.5)))
        assembler.FinishDestAudioFile()
        ' A new destination is started. The equality check below shows that nothing held from the
        ' earlier AddFile gets mixed into it.
        assembler.CreateDestinationFile(destination, New CopyAudioFile.CreateDestFileParams With {.DestinationFormat = New AudioFormat()}, True)
        Assert.Equal(CopyAudioFile.CopyResultEnum.OK, assembler.AddFile(second))
        assembler.FinishDestAudioFile()

        Assert.Equal(ToneFiles.ReadSamples(second), ToneFiles.ReadSamples(destination))
    End Sub
End Class

Public Class PeakFileTests
    Implements IClassFixture(Of ToneFiles)
    Private ReadOnly _Files As ToneFiles

    Public Sub New(files As ToneFiles)
        _Files = files
    End Sub

    <Fact>
    Public Sub ScansAndReadsBackAPeakFile()
        Dim audio As String = _Files.Tone("peaks.wav", 2, 0.5)
        Dim scanner As New PeakFile
        ' ScanAudioFile fills in peakFilename with the path it writes.
        Dim peakFilename As String = ""

        Assert.Equal(PeakFile.PeakFileErrorEnum.Ok, scanner.ScanAudioFile(audio, peakFilename))
        ' The peak file goes into a "Peakfiles" folder beside the audio file and takes the ".ppk"
        ' extension.
        Assert.Equal(Path.Combine(_Files.Folder, "Peakfiles", "peaks.ppk"), peakFilename)
        Assert.True(PeakFile.CheckPeakFileValid(audio))

        Dim reader As New PeakFile
        Assert.Equal(PeakFile.PeakFileErrorEnum.Ok, reader.ReadAudioPeakFile(audio, False))
        With reader.CurrentHeader
            Assert.Equal(2S, .AudioChannels)
            Assert.Equal(44100, .AudioSampleRate)
            ' 2 s × 44100 gives 88200, so the header counts frames, not interleaved samples.
            Assert.Equal(88200, .AudioNumberSamples)
            ' 88200 frames divided by 500 gives 176.4, which is rounded up to 177 peak samples.
            Assert.Equal(177.0, .NumberPeakSamples)
            ' An amplitude of 0.5 is about 16383 at full scale, and the left-channel maximum must
            ' come close to it.
            Assert.InRange(.MaxLeftLevel, 15000S, 16384S)
        End With
        Dim firstSecond As Short() = Nothing
        Assert.True(reader.GetSamples(0, 44100, firstSecond))
        ' 44100 \ 500 gives 88 for the first second, and the expected length is twice that, 176
        ' values.
        Assert.Equal(2 * (44100 \ 500), firstSecond.Length)
    End Sub

    <Fact>
    Public Sub APeakFileGoesStaleWhenTheAudioChanges()
        Dim audio As String = _Files.Tone("stale.wav", 1)
        Assert.Equal(PeakFile.PeakFileErrorEnum.Ok, New PeakFile().ScanAudioFile(audio))
        Assert.True(PeakFile.CheckPeakFileValid(audio))

        ' The same audio file is rewritten at 1.5 s, so the earlier peak file no longer matches
        ' it.
        _Files.Tone("stale.wav", 1.5)
        Assert.False(PeakFile.CheckPeakFileValid(audio))
        ' With False, a stale peak file gives InvalidPeakFile. With True, the read returns Ok and
        ' leaves the peak file valid again.
        Assert.Equal(PeakFile.PeakFileErrorEnum.InvalidPeakFile, New PeakFile().ReadAudioPeakFile(audio, False))
        Assert.Equal(PeakFile.PeakFileErrorEnum.Ok, New PeakFile().ReadAudioPeakFile(audio, True))
        Assert.True(PeakFile.CheckPeakFileValid(audio))
    End Sub
End Class

Public Class AudioFormatTests
    <Fact>
    Public Sub LegacySerialisationRoundTrips()
        Dim mp3 As New AudioFormat(AudioFormat.FormatTypeEnum.Mp3, AudioFormat.SamplerateEnum.FQ_48_KHZ, AudioFormat.ChannelsEnum.Mono, AudioFormat.BitRateEnum.Br128Kbps)
        ' LegacySerialisation gives the format as text, and assigning that text to a new object
        ' reads it back.
        Dim text As String = mp3.LegacySerialisation
        Dim copy As New AudioFormat With {.LegacySerialisation = text}
        Assert.Equal(AudioFormat.FormatTypeEnum.Mp3, copy.FormatType)
        Assert.Equal(AudioFormat.SamplerateEnum.FQ_48_KHZ, copy.SampleRate)
        Assert.Equal(AudioFormat.ChannelsEnum.Mono, copy.Channels)
        ' The Br128Kbps setting reads back as a plain bit rate of 128.
        Assert.Equal(128, copy.BitRate)

        Dim adpcm As New AudioFormat With {.WavFormatTag = AudioFormat.WavFormatTagsEnum.IMA_ADPCM}
        Dim adpcmCopy As AudioFormat = adpcm.GetCopy()
        Assert.Equal(AudioFormat.WavFormatTagsEnum.IMA_ADPCM, adpcmCopy.WavFormatTag)
        ' GetCopy keeps the WAV format tag, and the copy compares as equal to the original.
        Assert.Equal(adpcm, adpcmCopy)
    End Sub

    <Fact>
    Public Sub OpusIsAlways48kHzAndUnknownTypesReadAsNone()
        ' The text asks for 22050 Hz, but an Opus format reads back as 48 kHz.
        Dim opus As New AudioFormat With {.LegacySerialisation = "FormatType=OPUS SampleRate=22050 Channels=2 BitRate=64"}
        Assert.Equal(AudioFormat.FormatTypeEnum.Opus, opus.FormatType)
        Assert.Equal(AudioFormat.SamplerateEnum.FQ_48_KHZ, opus.SampleRate)

        Dim unknown As New AudioFormat With {.LegacySerialisation = "FormatType=XYZ SampleRate=8000"}
        Assert.Equal(AudioFormat.FormatTypeEnum.None, unknown.FormatType)
        ' The extension is matched without regard to case and is taken from a full path. An
        ' unknown extension gives None.
        Assert.Equal(AudioFormat.FormatTypeEnum.Mp3, AudioFormat.GetAudioFormatTypeFromFileExtension("C:\audio\Song.MP3"))
        Assert.Equal(AudioFormat.FormatTypeEnum.None, AudioFormat.GetAudioFormatTypeFromFileExtension("readme.txt"))
    End Sub

    <Fact>
    Public Sub FormatFilterNamesEachFormatOnce()
        ' The HiDefAF filter lists five formats, each as a description|pattern pair followed by a
        ' bar, including after the last one.
        Assert.Equal("Windows WAV (*.wav)|*.wav|MPEG Layer 3 (*.mp3)|*.mp3|Ogg Vorbis (*.ogg)|*.ogg|" &
                     "MPEG Layer 2 (*.mp2)|*.mp2|Opus Audio (*.opus)|*.opus|",
                     MultimediaApi.GetFormatFilter(AudioFormat.FormatTypeEnum.HiDefAF))
    End Sub
End Class

Public Class AudioFileLengthTests
    Implements IClassFixture(Of ToneFiles)
    Private ReadOnly _Files As ToneFiles

    Public Sub New(files As ToneFiles)
        _Files = files
    End Sub

    <Fact>
    Public Sub ReadsTheLengthOfAWavAndMinusOneForNoFile()
        Dim audio As String = _Files.Tone("length.wav", 2.5, rate:=48000, channels:=1)
        ' The length is compared to three decimal places.
        Assert.Equal(2.5, Multimedia5Shared.ReadAudioFileLength(audio).TotalSeconds, 3)
        ' A file that does not exist gives -1 s rather than an exception.
        Assert.Equal(TimeSpan.FromSeconds(-1), Multimedia5Shared.ReadAudioFileLength(_Files.PathOf("none.wav")))
    End Sub
End Class

Public Class OpusFileEncoderTests
    Implements IClassFixture(Of ToneFiles)
    Private ReadOnly _Files As ToneFiles

    Public Sub New(files As ToneFiles)
        _Files = files
    End Sub

    <Fact>
    Public Sub EncodesAShortWavToOggOpus()
        Dim source As String = _Files.Tone("opus-source.wav", 1)
        Dim destination As String = _Files.PathOf("encoded.opus")
        Dim encoder As New OpusFileEncoder
        ' The value starts at -1, so it stays -1 if no progress event is raised at all.
        Dim lastProgress As Integer = -1
        AddHandler encoder.ProgressChanged, Sub(sender, e) lastProgress = e.ProgressPercentage

        ' EncodeFile returns True when the encoding succeeds.
        Assert.True(encoder.EncodeFile(source, destination, 2, 10, 96))

        Dim bytes As Byte() = File.ReadAllBytes(destination)
        ' ASCII decoding gives one character per byte, so each index found in the text is also the
        ' byte offset in the array.
        Dim text As String = System.Text.Encoding.ASCII.GetString(bytes)
        Assert.StartsWith("OggS", text)
        Assert.Contains("OpusHead", text)
        Assert.Contains("OpusTags", text)
        Assert.Equal(100, lastProgress)
        ' The granule of the last page counts 48 kHz samples: about one second (less the
        ' resampler's latency) after the encoder's pre-skip.
        Dim lastPage As Integer = text.LastIndexOf("OggS", StringComparison.Ordinal)
        ' In the OpusHead packet, the pre-skip is a little-endian 16-bit value 10 bytes after the
        ' start of the magic.
        Dim preSkip As Integer = BitConverter.ToUInt16(bytes, text.IndexOf("OpusHead", StringComparison.Ordinal) + 10)
        ' The granule position is the 64-bit value at byte 6 of an Ogg page header. Less the
        ' pre-skip, it should be close to the 48000 samples of 1 s, and no more than that.
        Assert.InRange(BitConverter.ToInt64(bytes, lastPage + 6) - preSkip, 47500L, 48000L)
    End Sub
End Class
