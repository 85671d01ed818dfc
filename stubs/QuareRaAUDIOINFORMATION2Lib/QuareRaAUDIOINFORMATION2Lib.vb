' Stand-in for the QuareRa audio information COM library (QuareRaAUDIOINFORMATION2Lib): reads the
' type, wave format tag and duration of an audio file, handing the reading on to TagLibSharp.
Namespace QuareRaAUDIOINFORMATION2Lib
    Public Enum AudioInformationTypes
        aiUNKNOWN = 0
        aiWAVE = 1
        aiMPEG = 2
    End Enum

    Public Enum WaveFormatTags
        wfUNKNOWN = 0
        wfPCM = 1
    End Enum

    Public Class AudioInformation2
        Public ReadOnly Property Type As AudioInformationTypes
        Public ReadOnly Property FormatTag As WaveFormatTags
        ''' <summary>Seconds.</summary>
        Public ReadOnly Property Duration As Double

        Public Sub GetAudioInformation(filename As String)
            Using file As TagLib.File = TagLib.File.Create(filename)
                _Duration = file.Properties.Duration.TotalSeconds
                _FormatTag = WaveFormatTags.wfUNKNOWN
                If TypeOf file Is TagLib.Riff.File Then
                    _Type = AudioInformationTypes.aiWAVE
                    Dim waveCodec = file.Properties.Codecs.OfType(Of TagLib.Riff.WaveFormatEx)().FirstOrDefault()
                    If waveCodec.FormatTag <> 0 Then _FormatTag = CType(waveCodec.FormatTag, WaveFormatTags)
                ElseIf TypeOf file Is TagLib.Mpeg.AudioFile Then
                    _Type = AudioInformationTypes.aiMPEG
                Else
                    _Type = AudioInformationTypes.aiUNKNOWN
                End If
            End Using
        End Sub
    End Class
End Namespace
