Imports NAudio.Wave

Public Class Mp3FileWriter
    Inherits Object

    ''' <summary>
    ''' Creates an MP3 file from a the source. Copied from the WaveFileWriter class, modified to suit
    ''' </summary>
    ''' <param name="filename">The name of the mp3 file to create</param>
    ''' <param name="sourceProvider">The source sample provider</param>
    ''' <param name="kbps">The output bitrate in kbps</param>
    Public Shared Sub CreateMp3File(filename As String, sourceProvider As ISampleProvider, kbps As Integer)
        If String.IsNullOrWhiteSpace(filename) Then Throw New ArgumentNullException(NameOf(filename))
        If sourceProvider Is Nothing Then Throw New ArgumentNullException(NameOf(sourceProvider))

        Dim mp3Writer As New Multimedia5.CopyAudioFile

        With mp3Writer
            ' Unity volume and no normalising, so the samples are encoded as the mix produced
            ' them.
            .AutoTop = False
            .MixVolume = 1
            .Normalise = False
        End With

        Dim createParams As New Multimedia5.CopyAudioFile.CreateDestFileParams
        ' Rate and channels come from the source, so the samples added below match the file's
        ' layout.
        createParams.DestinationFormat = New Multimedia5.AudioFormat(Multimedia5.AudioFormat.FormatTypeEnum.MP3, sourceProvider.WaveFormat.SampleRate, sourceProvider.WaveFormat.Channels, kbps)
        mp3Writer.CreateDestinationFile(filename, createParams, False)

        ' One second at the source's own format. When read back as 16-bit, a 44.1 kHz stereo float
        ' source (352,800 bytes) yields 176,400 shorts, or 2 s of audio.
        Dim buffer(sourceProvider.WaveFormat.AverageBytesPerSecond - 1) As Byte

        Dim writeBuffer() As Short

        Dim wp As IWaveProvider = sourceProvider.ToWaveProvider16

        While True
            Dim bytesRead = wp.Read(buffer, 0, sourceProvider.WaveFormat.AverageBytesPerSecond)
            If bytesRead = 0 Then
                ' end of source provider
                Exit While
            End If

            ' Two bytes per 16-bit sample. The division is exact because 16-bit reads return whole
            ' samples.
            writeBuffer = CType(Array.CreateInstance(GetType(Short), bytesRead \ 2), Short())
            ' BlockCopy counts bytes, not elements.
            System.Buffer.BlockCopy(buffer, 0, writeBuffer, 0, bytesRead)
            mp3Writer.AddSamples(writeBuffer)
        End While
        ' Called after the source is exhausted so the file is finalised.
        mp3Writer.FinishDestAudioFile()

    End Sub

End Class
