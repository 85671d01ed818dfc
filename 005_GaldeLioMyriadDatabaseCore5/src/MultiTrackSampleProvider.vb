Imports GaldeLio.Common5
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

''' <summary>
''' Mixes the items of a multitrack session into one stream of the given rate and channels, for
''' LogMixdown. Each item plays its audio from AudioOffset.Start for AudioOffset.Length, placed at
''' its SessionOffset, at the volume its VolumeInstructionPoints give (percent, positions relative
''' to the item's SessionOffset, straight lines between points). Sources are opened when their
''' item starts and closed when it ends.
''' </summary>
Public Class MultiTrackSampleProvider
    Implements ISampleProvider, IDisposable

    Private Class Clip
        Public Item As MultitrackItem
        Public StartFrame As Long
        Public EndFrame As Long
        Public Reader As WaveStream
        Public Source As ISampleProvider
    End Class

    Private ReadOnly _WaveFormat As WaveFormat
    Private ReadOnly _Clips As New List(Of Clip)
    Private _PositionFrames As Long
    Private _TotalFrames As Long

    Public Sub New(sampleRate As Integer, channels As Integer)
        _WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(sampleRate, channels)
    End Sub

    Public Property Progress As ProgressClass

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _WaveFormat
        End Get
    End Property

    ''' <summary>
    ''' Lays out every item that has audio and a length; the mix lasts until the last one ends.
    ''' </summary>
    Public Sub Init(tracks As List(Of MultiTrackTrack))
        Close()
        _Clips.Clear()
        _PositionFrames = 0
        For Each item In From t In tracks Where t IsNot Nothing From i In t.Items Where i IsNot Nothing AndAlso i.AudioPath > "" AndAlso i.AudioOffset.Length > TimeSpan.Zero Select i
            Dim startFrame = ToFrames(item.SessionOffset)
            _Clips.Add(New Clip With {.Item = item, .StartFrame = startFrame, .EndFrame = startFrame + ToFrames(item.AudioOffset.Length)})
        Next
        _TotalFrames = If(_Clips.Count = 0, 0, _Clips.Max(Function(c) c.EndFrame))
    End Sub

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim channels = _WaveFormat.Channels
        Dim frames = CInt(Math.Min(count \ channels, _TotalFrames - _PositionFrames))
        If frames <= 0 Then Return 0
        Array.Clear(buffer, offset, frames * channels)
        Dim lastFrame = _PositionFrames + frames

        For Each clip In _Clips
            If clip.EndFrame <= _PositionFrames OrElse clip.StartFrame >= lastFrame Then Continue For
            Dim firstClipFrame = Math.Max(clip.StartFrame, _PositionFrames)
            Dim clipFrames = CInt(Math.Min(clip.EndFrame, lastFrame) - firstClipFrame)
            If clip.Source Is Nothing Then Open(clip, firstClipFrame)
            Dim samples(clipFrames * channels - 1) As Single
            Dim samplesRead = 0
            Do While samplesRead < samples.Length
                Dim readNow = clip.Source.Read(samples, samplesRead, samples.Length - samplesRead)
                If readNow <= 0 Then Exit Do
                samplesRead += readNow
            Loop
            Dim points = clip.Item.VolumeInstructionPoints
            For index = 0 To samplesRead - 1
                Dim frame = firstClipFrame + index \ channels
                Dim gain = GetVolume(points, TimeSpan.FromSeconds((frame - clip.StartFrame) / _WaveFormat.SampleRate)) / 100
                Dim target = offset + CInt(frame - _PositionFrames) * channels + index Mod channels
                buffer(target) += CSng(samples(index) * gain)
            Next
            If clip.EndFrame <= lastFrame Then CloseClip(clip)
        Next

        _PositionFrames = lastFrame
        If Progress IsNot Nothing Then Progress.CurrentActionProgress = 100 * _PositionFrames / _TotalFrames
        Return frames * channels
    End Function

    ''' <summary>
    ''' The volume (percent) at a time into the item: the first point's volume before it, the last
    ''' point's after it, a straight line between two points; 100 without points.
    ''' </summary>
    Friend Shared Function GetVolume(points As List(Of GaldeLio.MyriadMediaEngineCore5.MediaVolumePoint), position As TimeSpan) As Double
        If points Is Nothing OrElse points.Count = 0 Then Return 100
        Dim ordered = points.Where(Function(p) p IsNot Nothing).OrderBy(Function(p) p.Position).ToList
        If ordered.Count = 0 Then Return 100
        If position <= ordered.First.Position Then Return ordered.First.Volume
        For index = 1 To ordered.Count - 1
            Dim before = ordered(index - 1)
            Dim after = ordered(index)
            If position <= after.Position Then
                Dim span = (after.Position - before.Position).Ticks
                If span <= 0 Then Return after.Volume
                Return before.Volume + (after.Volume - before.Volume) * (position - before.Position).Ticks / span
            End If
        Next
        Return ordered.Last.Volume
    End Function

    ''' <summary>
    ''' Opens the item's file at the point the mix has reached, converted to the mix's channels and
    ''' rate. MP3 files are decoded through ACM; other files are read as WAV.
    ''' </summary>
    Private Sub Open(clip As Clip, atFrame As Long)
        Dim path = clip.Item.AudioPath
        If IO.Path.GetExtension(path).Equals(".mp3", StringComparison.OrdinalIgnoreCase) Then
            clip.Reader = New Mp3FileReaderBase(path, Function(format) New AcmMp3FrameDecompressor(format))
        Else
            clip.Reader = New WaveFileReader(path)
        End If
        clip.Reader.CurrentTime = clip.Item.AudioOffset.Start + TimeSpan.FromSeconds((atFrame - clip.StartFrame) / _WaveFormat.SampleRate)
        Dim source = clip.Reader.ToSampleProvider
        If source.WaveFormat.Channels = 1 AndAlso _WaveFormat.Channels = 2 Then
            source = New MonoToStereoSampleProvider(source)
        ElseIf source.WaveFormat.Channels = 2 AndAlso _WaveFormat.Channels = 1 Then
            source = New StereoToMonoSampleProvider(source)
        ElseIf source.WaveFormat.Channels <> _WaveFormat.Channels Then
            Throw New NotSupportedException($"'{path}' has {source.WaveFormat.Channels} channels, which cannot be mixed into {_WaveFormat.Channels}.")
        End If
        If source.WaveFormat.SampleRate <> _WaveFormat.SampleRate Then source = New WdlResamplingSampleProvider(source, _WaveFormat.SampleRate)
        clip.Source = source
    End Sub

    Private Shared Sub CloseClip(clip As Clip)
        clip.Reader?.Dispose()
        clip.Reader = Nothing
        clip.Source = Nothing
    End Sub

    Private Function ToFrames(time As TimeSpan) As Long
        Return CLng(time.TotalSeconds * _WaveFormat.SampleRate)
    End Function

    ''' <summary>
    ''' Closes any source still open.
    ''' </summary>
    Public Sub Close()
        For Each clip In _Clips
            CloseClip(clip)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

End Class
