Imports System.Xml.Linq
Imports GaldeLio.Multimedia5
Imports GaldeLio.SmoothStream5

Public Class SmoothStreamSettingsTests
    <Fact>
    Public Sub SavesAProfileAndLoadsItBackWithItsRules()
        Dim profileName As String = "AudioTests" & Guid.NewGuid().ToString("N")
        Dim settings As SmoothStreamSettings = SmoothStreamSettings.Current
        Assert.True(settings.LoadProfile(profileName, True))
        Dim settingsFile As String = GaldeLio.Common5.___BRGeneral.GetLocalFilesDirectory(profileName) & "\SmoothStream v5\Settings.xml"
        Try
            ' The first load had no file, so it wrote one in the current version.
            Dim saved As XDocument = ReadSettings(settingsFile)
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
            Assert.Equal("5.02", ReadSettings(settingsFile).Root.@version)
        Finally
            File.Delete(settingsFile)
            settings.LoadDefaultProfile()
        End Try
    End Sub

    ' Read through a stream: the profile path may hold backslashes, which a URI would turn into folders.
    Private Shared Function ReadSettings(filename As String) As XDocument
        Using stream As FileStream = File.OpenRead(filename)
            Return XDocument.Load(stream)
        End Using
    End Function
End Class

Public Class SmoothStreamPlayerTests
    ' A player gets its engine at the first open; until then its play rate is 1 and a device sub-index is only kept.
    <Fact>
    Public Sub APlayerWithNoEngineYetReportsPlayRateOneAndKeepsADeviceSubIndex()
        Using player As New AudioPlayer()
            Assert.Equal(1.0F, player.PlayRate)
            player.DeviceSubIndex = 2
            Assert.Equal(2S, player.DeviceSubIndex)
        End Using
    End Sub
End Class
