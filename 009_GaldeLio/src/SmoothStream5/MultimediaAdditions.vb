' Provides two audio file helpers built on external audio components. GetAudioFileLength returns a
' duration, or -1 on any failure, choosing between the BRAudio5 duration call and the AudioFile2
' component according to a MultimediaApi check. CreateAudioFileNct creates a new audio file in a
' requested format after deleting any existing one. It returns True or False and brackets its work
' with entry and exit debug logging.
Imports GaldeLio.Multimedia5

Namespace SmoothStream5
Friend Module MultimediaAdditions
  Public Function GetAudioFileLength(filename As String) As Double
    ' A reported length of zero or less ends early with -1, the same value callers get for every
    ' other failure.
    If GetFileLength(filename) <= 0 Then Return -1
    If MultimediaApi.DoesAudioFileNeedMfConversion(filename) Then
      Dim mfDuration As Single
      ' Only a zero return from GetDuration counts as success; its value is returned without the
      ' division by 1000 applied on the other path.
      If BRAudio5_API.GetDuration(filename, mfDuration) = 0 Then
        Return mfDuration
      Else
        Return -1
      End If
    Else
      Dim audio2 As New PSqAUDIOFILE2Lib.AudioFile2

      Try
        audio2.OpenFile(filename, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)

        ' Duration is scaled down by 1000 to seconds, so 183500 becomes 183.5.
        Dim duration As Single = audio2.Duration / 1000
        audio2.CloseFile()

        Return duration
      Catch ex As Exception
        Return -1
      End Try
    End If
  End Function

  Public Function CreateAudioFileNct(filename As String, ByRef audioFormat As AudioFormat, ByRef silentMode As Boolean) As Boolean
    EnterMethod2(DebugMode.Normal, "")

    ' A missing format fails at once; the message box appears only when silentMode is False.
    If audioFormat Is Nothing Then
      If Not silentMode Then MsgBox("There was a problem creating the file '" & filename &
                                    "' becuase no Audio Format has been specified", MsgBoxStyle.Exclamation)
      ExitMethod2(DebugMode.Normal, "Exit as no Audio Format set")
      Return False
    End If

    ' Any existing file is deleted first so the new one is created from scratch; if the delete
    ' fails, the error is reported and False is returned before anything is opened.
    If System.IO.File.Exists(filename) Then
      Try
        DFSDelete(filename)
      Catch ex As Exception
        ReportError("deleting the old file to record over", ex, silentMode)
        ExitMethod2(DebugMode.Normal, "")
        Return False
      End Try
    End If

    Dim audio As New PSqAUDIOFILE2Lib.AudioFile2

    audio.WmaFormatEnabled = True ' Required for WMA formats support
    ' formatType starts as DEFAULT and stays there for OggFlac or any unmatched format, which the
    ' check below turns into a False return.
    Dim formatType As PSqAUDIOCOMPRESS2Lib.FormatTypeConstants = PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.DEFAULT
    With audioFormat
      Select Case .FormatType
        Case AudioFormat.FormatTypeEnum.Wav
          formatType = PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV
          audio.SetFormatPCM(.SampleRate, .Channels, .BitsPerSample)
        Case AudioFormat.FormatTypeEnum.mp2
          formatType = PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.MP2
          audio.SetFormatMP2(.SampleRate, .BitRate, .Channels)
        Case AudioFormat.FormatTypeEnum.Mp3
          formatType = PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.MP3
          Dim mp3Format As New PSqAUDIOFILE2Lib.AudioFile2LameEnc
          mp3Format.Frequency = .SampleRate
          mp3Format.Bitrate = .BitRate
          mp3Format.Channels = .Channels
          audio.SetFormatMP3Ex(mp3Format)
        Case AudioFormat.FormatTypeEnum.Ogg
          ' Ogg Vorbis uses the RAW constant for creation, while the Vorbis settings come from
          ' SetFormatOggVorbis with both bitrate bounds set to BR_NONE.
          formatType = PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.RAW
          audio.SetFormatOggVorbis(.SampleRate, .Channels, .BitRate, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE,
                                   PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, -1)
        Case AudioFormat.FormatTypeEnum.OggFlac
          ' Not Supported
      End Select
    End With

    Append("Opening Audio File - Format " & formatType.ToString, DebugMode.Normal, DebugIndent.None)
    If formatType = PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.DEFAULT Then
      ExitMethod2(DebugMode.Normal, "No valid format found to create")
      Return False
    End If

    Try
      ' The file is created and then closed straight away, so this method writes no audio into it.
      audio.CreateFile(filename, formatType)
    Catch ex As Exception
      ReportError("creating the new audio file " & filename, ex, silentMode)
      ExitMethod2(DebugMode.Normal, "exit due to file creation error")
      Return False
    End Try

    Append("Close the audio file", DebugMode.Normal, DebugIndent.None)
    Try
      audio.CloseFile()
    Catch ex As Exception
      ' Give it a chance, but don't crash the program
    End Try
    ExitMethod2(DebugMode.Normal, "Success")
    Return True
  End Function
End Module
End Namespace
