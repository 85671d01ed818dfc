Imports GaldeLio.Multimedia5
Imports NAudio.Wave

''' <summary>
''' Monitors a recording (line-in) device of this computer: 16-bit stereo capture, the peak of
''' each buffer on each channel taken as the levels.
''' </summary>
Public Class AudioMonitorLineIn
    Inherits AudioMonitorBase

    Private Const SAMPLE_RATE As Integer = 44100
    Private Const BUFFER_MILLISECONDS As Integer = 100

    Private _WaveIn As WaveInEvent

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
    End Sub

    Protected Overrides Function DoStartup() As Boolean
        Try
            _WaveIn = New WaveInEvent With {
                .DeviceNumber = Settings.Source.LineInDeviceNumber,
                .WaveFormat = New WaveFormat(SAMPLE_RATE, 16, 2),
                .BufferMilliseconds = BUFFER_MILLISECONDS
            }
            AddHandler _WaveIn.DataAvailable, AddressOf WaveIn_DataAvailable
            AddHandler _WaveIn.RecordingStopped, AddressOf WaveIn_RecordingStopped
            _WaveIn.StartRecording()
            IsConnected = True
            ConnectionCaption = Settings.Source.ToString
            Return True
        Catch ex As Exception
            ReportError($"opening {Settings.Source} for the audio monitor", ex, True)
            ConnectionCaption = $"{Settings.Source}: {ex.Message}"
            _WaveIn?.Dispose()
            _WaveIn = Nothing
            Return False
        End Try
    End Function

    Protected Overrides Sub DoShutdown()
        If _WaveIn Is Nothing Then Return
        RemoveHandler _WaveIn.DataAvailable, AddressOf WaveIn_DataAvailable
        RemoveHandler _WaveIn.RecordingStopped, AddressOf WaveIn_RecordingStopped
        Try
            _WaveIn.StopRecording()
        Catch ex As Exception
            ReportError("stopping the audio monitor's line in", ex, True)
        End Try
        _WaveIn.Dispose()
        _WaveIn = Nothing
    End Sub

    Private Sub WaveIn_DataAvailable(sender As Object, e As WaveInEventArgs)
        UpdateLevels(GetPeakLevels(e.Buffer, e.BytesRecorded), Date.UtcNow)
    End Sub

    ''' <summary>
    ''' A device that stops by itself (e.g. unplugged) has no input any more: its levels drop to
    ''' zero so that silence is detected.
    ''' </summary>
    Private Sub WaveIn_RecordingStopped(sender As Object, e As StoppedEventArgs)
        If e.Exception IsNot Nothing Then ReportError($"recording from {Settings.Source} for the audio monitor", e.Exception, True)
        IsConnected = False
        ConnectionCaption = $"{Settings.Source}: stopped"
        UpdateLevels(New LevelsStructure, Date.UtcNow)
    End Sub

    ''' <summary>
    ''' The peak of interleaved 16-bit stereo samples on each channel, as a percentage of full
    ''' scale.
    ''' </summary>
    Friend Shared Function GetPeakLevels(buffer As Byte(), bytesRecorded As Integer) As LevelsStructure
        Dim peakLeft, peakRight As Integer
        For index As Integer = 0 To bytesRecorded - 4 Step 4
            peakLeft = Math.Max(peakLeft, Math.Abs(CInt(BitConverter.ToInt16(buffer, index))))
            peakRight = Math.Max(peakRight, Math.Abs(CInt(BitConverter.ToInt16(buffer, index + 2))))
        Next
        Return New LevelsStructure With {.LeftLevel = CSng(Math.Min(100, peakLeft * 100.0 / 32768)), .RightLevel = CSng(Math.Min(100, peakRight * 100.0 / 32768))}
    End Function

End Class
