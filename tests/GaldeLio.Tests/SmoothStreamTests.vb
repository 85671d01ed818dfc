Imports System.Xml.Linq
Imports GaldeLio.Multimedia5
Imports GaldeLio.SmoothStream5

Public Class SmoothStreamSettingsTests
    <Fact>
    Public Sub SavesAProfileAndLoadsItBackWithItsRules()
        Dim profileName As String = "AudioTests" & Guid.NewGuid().ToString("N")
        Dim settings As SmoothStreamSettings = SmoothStreamSettings.Current
        Assert.True(settings.LoadProfile(profileName, True))
        Dim settingsFile As String = GaldeLio.Common5.BRGeneral.GetLocalFilesDirectory(profileName) & "\SmoothStream v5\Settings.xml"
        Try
            ' The first load had no file, so it wrote one in the current version.
            Dim saved As XDocument = XDocument.Load(settingsFile)
            Assert.Equal("5.02", saved.Root.@version)
            Assert.Equal(settings.PlayBufferLengthMS.ToString(), saved.Root.<playBuffers>.<individualLengthMs>.Value)

            ' A version 5.01 file keeps its pre-roll as a duration text; short buffers are raised to their floors.
            Dim older = <smoothStreamSettings version="5.01">
                            <format><sampleRate>48000</sampleRate><channels>1</channels></format>
                            <playBuffers><individualLengthMs>5</individualLengthMs><totalLengthMs>15</totalLengthMs></playBuffers>
                            <recording><levelTriggerPreRoll>PT0.1S</levelTriggerPreRoll></recording>
                        </smoothStreamSettings>
            older.Save(settingsFile)
            Assert.True(settings.LoadProfile(profileName, True))
            Assert.Equal(AudioFormat.SamplerateEnum.FQ_48_KHZ, settings.SampleRate)
            Assert.Equal(AudioFormat.ChannelsEnum.Mono, settings.Channels)
            Assert.Equal(10, settings.PlayBufferLengthMS)
            Assert.Equal(20, settings.TotalPlayBufferLengthMS)
            Assert.Equal(TimeSpan.FromMilliseconds(100), settings.RecordingLevelTriggerPreRoll)
            Assert.Equal("5.02", XDocument.Load(settingsFile).Root.@version)
        Finally
            File.Delete(settingsFile)
            settings.LoadDefaultProfile()
        End Try
    End Sub
End Class

Public Class AudioRecorderTests
    Implements IClassFixture(Of ToneFiles)
    Private ReadOnly _Files As ToneFiles

    Public Sub New(files As ToneFiles)
        _Files = files
    End Sub

    ' Capture devices cannot be driven under Mono (NAudio's wave-in buffers are copied, not pinned,
    ' when passed to the stand-in driver), so the recording itself is checked on Windows only; these
    ' are the checks RecordFile makes before and while opening the device.
    <Fact>
    Public Sub RecordFileChecksItsParametersAndTheDevice()
        Dim recorder As New PsqAudioRecorder With {.SilentMode = True}
        Assert.Equal(AudioRecorderBase.RecordFileReturnEnum.NoParams, recorder.RecordFile(Nothing))
        Assert.Equal(AudioRecorderBase.RecordFileReturnEnum.NoAudioFormat, recorder.RecordFile(New AudioRecorderBase.RecordFileParams With {.Filename = _Files.PathOf("rec.wav")}))
        Dim noName As New AudioRecorderBase.RecordFileParams With {.DestinationFormat = New AudioFormat()}
        Assert.Equal(AudioRecorderBase.RecordFileReturnEnum.NoFilename, recorder.RecordFile(noName))
        Dim badRate As New AudioRecorderBase.RecordFileParams With {.Filename = _Files.PathOf("rec.wav"), .DestinationFormat = New AudioFormat With {.SampleRate = CType(12345, AudioFormat.SamplerateEnum)}}
        Assert.Equal(AudioRecorderBase.RecordFileReturnEnum.InvalidDestinationFormat, recorder.RecordFile(badRate))

        ' The stand-in wave-in driver has no devices, so device 0 is refused and the recording is abandoned.
        Dim valid As New AudioRecorderBase.RecordFileParams With {.Filename = _Files.PathOf("rec.wav"), .DestinationFormat = New AudioFormat(), .WritePeakFile = True}
        Assert.Equal(AudioRecorderBase.RecordFileReturnEnum.InvalidDeviceNumber, recorder.RecordFile(valid))
        Assert.Equal(AudioRecorderBase.StatusEnum.Closed, recorder.Status)
        Assert.False(File.Exists(_Files.PathOf("rec.wav")))
    End Sub
End Class
