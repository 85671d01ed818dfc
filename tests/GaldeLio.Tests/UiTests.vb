Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Multimedia5

''' <summary>A level source the test drives by hand, each reading at a time the test gives.</summary>
Public Class StandInAudioMonitor
    Inherits AudioMonitorBase

    ''' <summary>
    ''' Holds each IsSilent value from IsSilentChanged, in the order raised, so a test can check
    ''' both how many transitions happened and their direction.
    ''' </summary>
    Public ReadOnly Changes As New List(Of Boolean)

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
        ' The handler is attached in the constructor, so no transition after construction can be
        ' missed.
        AddHandler IsSilentChanged, Sub(sender, e) Changes.Add(e.IsSilent)
    End Sub

    Public Sub Feed(level As Single, atSeconds As Double)
        ' The right channel gets half the left level. Each reading's time is a fixed UTC base plus
        ' atSeconds, so a test sets the clock exactly and does not depend on real time passing.
        UpdateLevels(New LevelsStructure With {.LeftLevel = level, .RightLevel = level / 2}, New Date(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(atSeconds))
    End Sub

    ''' <summary>
    ''' Nothing needs to be opened, so startup always reports success.
    ''' </summary>
    Protected Overrides Function DoStartup() As Boolean
        Return True
    End Function

    Protected Overrides Sub DoShutdown()
        ' Nothing to close: the test feeds the levels.
    End Sub
End Class

Public Class AudioMonitorTests

    Private Shared Function Settings(thresholdPercent As Single, silenceSeconds As Double) As AudioMonitorSettings
        Return New AudioMonitorSettings With {.SilenceThresholdPercent = thresholdPercent, .SilenceDuration = TimeSpan.FromSeconds(silenceSeconds)}
    End Function

    <Fact>
    Public Sub SilenceStartsAfterTheQuietDurationAndEndsWithSound()
        ' Threshold 5 and duration 10: quiet begins with the reading of 1 at second 1. At 10.9
        ' that is only 9.9 s, so not silent yet; at 11 it reaches 10 s and silence starts.
        Dim monitor As New StandInAudioMonitor(Settings(5, 10))
        monitor.Feed(40, 0)
        monitor.Feed(1, 1)
        monitor.Feed(1, 10.9)
        Assert.False(monitor.IsSilent)
        monitor.Feed(2, 11)
        Assert.True(monitor.IsSilent)
        ' A further quiet reading while already silent must raise no second change.
        monitor.Feed(0, 30)
        Assert.Equal({True}, monitor.Changes)
        monitor.Feed(60, 31)
        Assert.False(monitor.IsSilent)
        Assert.Equal({True, False}, monitor.Changes)
    End Sub

    <Fact>
    Public Sub SoundWithinTheDurationRestartsTheSilenceClock()
        ' The reading of 5.5 at second 9 is above the threshold of 5 and restarts the clock. Quiet
        ' runs from 12, so 21 gives only 9 s and 22 gives the full 10 s.
        Dim monitor As New StandInAudioMonitor(Settings(5, 10))
        monitor.Feed(5, 0)
        monitor.Feed(5.5F, 9)
        monitor.Feed(0, 12)
        monitor.Feed(0, 21)
        Assert.Empty(monitor.Changes)
        monitor.Feed(0, 22)
        Assert.Equal({True}, monitor.Changes)
    End Sub

    <Fact>
    Public Sub SettingsRoundTripThroughTheirXml()
        Dim original = Settings(3.5F, 20)
        With original
            .Source = New AudioMonitorSource With {.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTCP, .RemoteAddress = "studio1", .RemotePort = 9100}
            .UrlOnSilenceStart = "http://localhost/silence"
            .ApplicationOnSilenceEnd = New AudioMonitorApplication With {.Path = "restore.cmd", .Arguments = "/quiet"}
        End With
        ' Nests the settings inside an outer element. SetXml is then handed the namespaced child
        ' found by name, as a caller reading stored view settings would do.
        Dim tileXml = <audioMonitorViewSettings><%= original.GetXml(False) %></audioMonitorViewSettings>

        Dim copy As New AudioMonitorSettings
        Assert.True(copy.SetXml(tileXml.Elements(XName.Get("audioMonitorSettings", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault))
        Assert.Equal(AudioMonitorSource.SourceTypeEnum.RemoteTCP, copy.Source.SourceType)
        Assert.Equal("studio1:9100", copy.Source.ToString)
        Assert.Equal(3.5F, copy.SilenceThresholdPercent)
        Assert.Equal(TimeSpan.FromSeconds(20), copy.SilenceDuration)
        Assert.Equal("http://localhost/silence", copy.UrlOnSilenceStart)
        Assert.Equal("/quiet", copy.ApplicationOnSilenceEnd.Arguments)
        ' An application that was never set comes back with an empty path.
        Assert.Equal("", copy.ApplicationOnSilenceStart.Path)
        ' With False, the unset urlOnSilenceEnd is left out of the XML; with True, it is written.
        Assert.Null(original.GetXml(False).Element(AudioMonitorSettings.XmlNamespace + "urlOnSilenceEnd"))
        Assert.NotNull(original.GetXml(True).Element(AudioMonitorSettings.XmlNamespace + "urlOnSilenceEnd"))

        ' An element with no namespace is refused, and the assertion after it shows the earlier
        ' values are kept.
        Assert.False(copy.SetXml(<audioMonitorSettings/>))
        Assert.Equal("studio1", copy.Source.RemoteAddress)
    End Sub

    <Fact>
    Public Sub RemoteMonitorReadsLevelLinesAndCountsALostSenderAsSilence()
        ' Port 0 lets the system choose a free port, which is read back on the next line.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' A zero duration makes a single quiet reading enough to report silence.
        Dim remoteSettings = Settings(5, 0)
        remoteSettings.Source = New AudioMonitorSource With {.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTCP, .RemoteAddress = "localhost", .RemotePort = port}
        Dim monitor As New AudioMonitorRemoteTCP(remoteSettings)
        ' A blocking collection is used because changes may arrive on another thread. TryTake
        ' waits up to 5000 ms for each one.
        Dim changes As New Concurrent.BlockingCollection(Of Boolean)
        AddHandler monitor.IsSilentChanged, Sub(sender, e) changes.Add(e.IsSilent)
        Try
            Assert.True(monitor.Startup())
            Using client = listener.AcceptTcpClient(), writer As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True}
                ' The malformed line must not count as a reading. "0.5 1" has both values below 5,
                ' so it starts silence.
                writer.WriteLine("not a level")
                writer.WriteLine("0.5 1")
                Dim change As Boolean
                Assert.True(changes.TryTake(change, 5000))
                Assert.True(change)
                writer.WriteLine("75")
                Assert.True(changes.TryTake(change, 5000))
                Assert.False(change)
                Assert.Equal(75.0F, monitor.Levels.RightLevel)
            End Using
            Dim lost As Boolean
            ' Leaving the Using block closes the sender's connection, and the monitor must then
            ' report silence.
            Assert.True(changes.TryTake(lost, 5000))
            Assert.True(lost)
        Finally
            ' Shutdown sits in Finally so the monitor stops even when an assertion fails.
            monitor.Shutdown()
            listener.Stop()
        End Try
    End Sub

End Class
