' Mixes a list of multitrack tracks into one WAV or MP3 file for the export-provider interface.
' The class keeps a byte limit for each format, set in the constructor, and an output AudioFormat
' that only accepts WAV or MP3. CreateOutputFile finds the session length from each track's offset
' plus duration and rejects a mix whose estimated size passes the limit. It then renders the
' tracks through a MultiTrackSampleProvider into a temp file with WaveFileWriter or Mp3FileWriter,
' and copies that file to the target. The size check, the sample rate and the writer choice all
' read AudioFormat, so set it before exporting.
Imports NAudio.Wave

''' <summary>
''' Exports Log items to a file
''' </summary>
Public Class LogMixdown
    Implements IMultiTrackExportProvider
    Private _maxLengthBytes As New Dictionary(Of GaldeLio.Multimedia5.AudioFormat.FormatTypeEnum, Long)
    ''' <summary>
    ''' Store the maximum length in bytes allowed for a mixdown of the format provided, in bytes
    ''' </summary>
    ''' <remarks>If the format provided doesn't exist, will add it. If it exists will set it.</remarks>
    Public Property MaxLengthBytes(ByVal formatType As WaveFormatEncoding) As Long
        Get
            ' A format with no stored limit returns Nothing, which becomes 0 for a Long.
            If _maxLengthBytes.ContainsKey(formatType) Then
                Return _maxLengthBytes(formatType)
            Else
                Return Nothing
            End If
        End Get
        Private Set(value As Long)
            ' The setter is private, so the limits can only change inside this class.
            If _maxLengthBytes.ContainsKey(formatType) Then
                _maxLengthBytes(formatType) = value
            Else
                _maxLengthBytes.Add(formatType, value)
            End If
        End Set
    End Property

    Public Sub New()
        ' 2^31 - 1025 gives 2,147,482,623 bytes for WAV, and the MP3 limit is 2,147,483,647.
        MaxLengthBytes(GaldeLio.Multimedia5.AudioFormat.FormatTypeEnum.Wav) = 2 ^ 31 - 1025 '2 gb minus 1kb
        MaxLengthBytes(GaldeLio.Multimedia5.AudioFormat.FormatTypeEnum.MP3) = 2 ^ 31 - 1

    End Sub

    ''' <summary>
    ''' Holds the output format for mixed audio file. The format must be PCM or MP3.
    ''' </summary>
    Private _audioFormat As New GaldeLio.Multimedia5.AudioFormat
    Public Property AudioFormat() As GaldeLio.Multimedia5.AudioFormat
        Set(value As GaldeLio.Multimedia5.AudioFormat)
            If value Is Nothing Then Throw New ArgumentNullException("value")

            ' These are the only two formats CreateOutputFile has writers for.
            Select Case (value.FormatType)
                Case GaldeLio.Multimedia5.AudioFormat.FormatTypeEnum.Wav, GaldeLio.Multimedia5.AudioFormat.FormatTypeEnum.MP3
                    _audioFormat = value
                Case Else
                    Throw New NotSupportedException(String.Format("The requested format ({0}) is not supported.", value.FormatType))
            End Select


        End Set
        Get
            Return _audioFormat
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMultiTrackExportProvider.Description
        Get
            Return "Log Mixdown"

        End Get
    End Property

    Public Property Exporter As MultiTrackExport Implements IMultiTrackExportProvider.Exporter

    Public Property Progress As Common5.ProgressClass Implements IMultiTrackExportProvider.Progress

    Public Property SessionTitle As String Implements IMultiTrackExportProvider.SessionTitle

    ''' <summary>
    ''' Ensure that the audio format required for the track is compatible
    ''' </summary>
    ''' <param name="track"></param>
    Public Sub ValidateAudioFormat(track As MultitrackItem) Implements IMultiTrackExportProvider.ValidateAudioFormat
        ' The null-conditional operators make a null track and a track with a null format both
        ' raise the same ArgumentException, so the media id in the message may be blank.
        If track?.AudioFormat Is Nothing Then
            Throw New ArgumentException(String.Format("The format of the audio for Media Item {0} is invalid.", track?.MediaItem?.MediaId))
        End If

        Select Case (track.AudioFormat.FormatType)
            Case GaldeLio.Multimedia5.AudioFormat.FormatTypeEnum.Wav, GaldeLio.Multimedia5.AudioFormat.FormatTypeEnum.MP3
                Return
            Case Else
                Throw New ArgumentException(String.Format("The audio for Media Item {0} is in a format that is not supported by this Multitrack Session ({1}).", track.MediaItem.MediaId, track.AudioFormat.FormatType))
        End Select
    End Sub

    Public Sub CreateOutputFile(filename As String, tracks As List(Of MultiTrackTrack)) Implements IMultiTrackExportProvider.CreateOutputFile
        Const MODULE_NAME As String = ""

        If String.IsNullOrWhiteSpace(filename) Then Throw New ArgumentNullException(NameOf(filename))
        If tracks Is Nothing Then Throw New ArgumentNullException(NameOf(tracks))
        ' An empty list is rejected here, but a list holding only Nothing entries reaches First on
        ' an empty sequence, which throws InvalidOperationException.
        If Not tracks.Any Then Throw New ArgumentException("Must have at least one track")

        EnterMethod(filename)
        'Find total length of the Export
        Dim exportLength = (From t As MultiTrackTrack In tracks Where t IsNot Nothing Select t.SessionOffset + t.AudioDuration).OrderByDescending(Function(ts As TimeSpan) ts.Ticks).First

        ' exportLength is the latest end time of any track. For example, a track at 10 s lasting
        ' 30 s and a track at 0 s lasting 35 s give 40 s.
        If exportLength <= TimeSpan.Zero Then
            Throw New InvalidOperationException("The supplied Log items would not result in anything to mix, either because no audio files were found or no tracks have any duration.")
        End If

        'exit if mixdown length will be too long
        If (AudioFormat.BytesPerSecond * exportLength.TotalSeconds > MaxLengthBytes(AudioFormat.FormatType)) Then
            ' With 176,400 bytes per second and the WAV limit, this is about 12,174 seconds,
            ' roughly 3 h 22 min 54 s.
            Dim maxLength = TimeSpan.FromSeconds(MaxLengthBytes(AudioFormat.FormatType) / AudioFormat.BytesPerSecond)
            Throw New InvalidOperationException(String.Format("The mixed file would exceed the maximum supported duration of  {0} for the {1} format.", maxLength, AudioFormat.FormatType))
        End If

        ' The mixer runs at the output sample rate and channel count, so the writers receive audio
        ' already in the target layout.
        Dim provider As New MultiTrackSampleProvider(AudioFormat.SampleRate, AudioFormat.Channels)
        provider.Init(tracks)
        provider.Progress = Progress

        ' The mix is written to a temp file with a matching extension, and the target is only
        ' replaced once the full write has finished.
        Dim tempFilename As String
        If AudioFormat.FormatType = Multimedia5.AudioFormat.FormatTypeEnum.Wav Then
            tempFilename = ___BRGeneral.GetTempFilename(".wav")
        Else
            tempFilename = ___BRGeneral.GetTempFilename(".mp3")
        End If
        Dim disposableList As New List(Of Object)
        disposableList.Add(provider)
        Try
        Select Case AudioFormat.FormatType
            Case Multimedia5.AudioFormat.FormatTypeEnum.Wav
                WaveFileWriter.CreateWaveFile16(tempFilename, provider)
            Case Multimedia5.AudioFormat.FormatTypeEnum.MP3
                Mp3FileWriter.CreateMp3File(tempFilename, provider, AudioFormat.BitRate)
        End Select


        ' File.Copy without overwrite throws if the destination exists, so any existing file is
        ' removed first.
        If System.IO.File.Exists(filename) Then GeneralEx.DFSDelete(filename)
            System.IO.File.Copy(tempFilename, filename)
        Finally
            ' A failed cleanup is swallowed so it cannot hide an earlier exception or fail an
            ' export that succeeded.
            Try 'ignore if temp file can't be deleted
                GeneralEx.DFSDelete(tempFilename)
            Catch ex As Exception

            End Try

            For Each item In disposableList
                ' Items that do not implement IDisposable are skipped by TryCast.
                TryCast(item, IDisposable)?.Dispose()
            Next
            provider.Close()
            ' This sits in Finally so it pairs with EnterMethod even when the export throws.
            ExitMethod(MODULE_NAME)
        End Try

    End Sub
End Class
