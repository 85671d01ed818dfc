' Encodes an audio file, optionally trimmed to a tick range, into an Ogg Opus file at 48 kHz, and
' reports percent progress through ProgressChanged. EncodeFile forwards to EncodeFileEx with both
' offsets at -1. EncodeFileEx validates its arguments, reads an optional per-pass delay from the
' registry, and opens the source with AudioFile2. It then decides whether an AudioCompress2
' instance must convert the PCM first. A read loop pulls chunks from the source, converts them
' when needed, and writes them to a Concentus OpusOggWriteStream until the source runs dry or the
' end offset is reached.
Imports System.ComponentModel
Imports System.Threading
Imports System.IO
Imports Concentus.Enums
Imports Concentus.Oggfile
Imports Concentus.Structs
Imports Microsoft.Win32

Namespace OpusAudio
Public Class OpusFileEncoder

    ''' <summary>
    ''' Indicates that the progress of the encoding operation has been updated.
    ''' </summary>
    Public Event ProgressChanged(sender As Object, e As ProgressChangedEventArgs)

    ''' <summary>
    ''' Encodes an audio file.
    ''' </summary>
    ''' <param name="inputFilePath">The path of the input file.</param>
    ''' <param name="outputFilePath">The path of the output file.</param>
    ''' <param name="outputChannels">The number of output channels.</param>
    ''' <param name="encoderComplexity">Opus encoder complexity. A value between 0 and 10.</param>
    ''' <param name="outputBitRate">Output bitrate, in Kbps.</param>
    Public Function EncodeFile(inputFilePath As String, outputFilePath As String, outputChannels As Integer,
                               Optional encoderComplexity As Integer = 10, Optional outputBitRate As Integer = 128) As Boolean
        ' Offsets of -1 disable both seeking and end truncation, so the whole source is encoded.
        Return EncodeFileEx(inputFilePath, -1, -1, outputFilePath, outputChannels, encoderComplexity, outputBitRate)
    End Function

    ''' <summary>
    ''' Offsets are TimeSpan ticks, and an end offset counts only when it is greater than the start.
    ''' Validation and setup errors throw. An exception during encoding returns False instead.
    ''' </summary>
    Public Function EncodeFileEx(inputFilePath As String, startOffsetTicks As Long, endOffsetTicks As Long, outputFilePath As String,
                                 outputChannels As Integer, Optional encoderComplexity As Integer = 10, Optional outputBitRate As Integer = 128) As Boolean

        Dim DEBUG_SECTION As String = ""
        Dim args As List(Of String) = Environment.GetCommandLineArgs().ToList()
        ___BRDebug.InitDebug(DEBUG_SECTION, args)

        If My.Computer.FileSystem.FileExists(inputFilePath) = False Then
            Dim errorMsg As String = String.Format("The file {0} was not found.", inputFilePath)
            ___BRDebug.Append(errorMsg, DebugMode.Normal, DebugIndent.None)
            Throw New IO.FileNotFoundException(errorMsg)
        End If
        If String.IsNullOrWhiteSpace(outputFilePath) = True Then
            Dim errorMsg As String = "outputFilePath cannot be empty."
            ___BRDebug.Append(errorMsg, DebugMode.Normal, DebugIndent.None)
            Throw New ArgumentException(errorMsg)
        End If
        If (outputChannels <> 1) And (outputChannels <> 2) Then
            Dim errorMsg As String = "outputChannels is invalid."
            ___BRDebug.Append(errorMsg, DebugMode.Normal, DebugIndent.None)
            Throw New ArgumentException(errorMsg)
        End If

        ' An existing output file is removed first; a failed delete is logged and rethrown before
        ' the source is opened.
        If My.Computer.FileSystem.FileExists(outputFilePath) = True Then
            Try
                GeneralEx.DFSDelete(outputFilePath)
            Catch ex As Exception
                ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
                Throw
            End Try
        End If

        Dim opusEncoderDelay As Integer
        opusEncoderDelay = 0
        Try
            ' If the key is missing, OpenSubKey returns Nothing and the next line throws; the
            ' empty Catch swallows that and the delay stays 0.
            Using reg As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                Using regSec As RegistryKey = reg.OpenSubKey("SOFTWARE\GaldeLio\Converters\Opus", False)
                    opusEncoderDelay = CInt(regSec.GetValue("ProcessDelayMs", opusEncoderDelay))
                End Using
            End Using
        Catch ex As Exception

        End Try
        ' The delay is bounded to 0..2000 because it is slept on every pass of the read loop.
        opusEncoderDelay = ModGeneral.ToRange(opusEncoderDelay, 0, 2000)
        DEBUG_SECTION = (String.Format("Opus encoding pass delay is {0}", opusEncoderDelay))
        ___BRDebug.Append(DEBUG_SECTION, DebugMode.Normal, DebugIndent.None)

        Dim oggOut As OpusOggWriteStream = Nothing
        Dim sourceAudio As PSqAUDIOFILE2Lib.AudioFile2 = New PSqAUDIOFILE2Lib.AudioFile2
        Dim destAudio As PSqAUDIOCOMPRESS2Lib.AudioCompress2 = Nothing

        Dim startOffsetBytes As Long = 0
        Dim endOffsetBytes As Long = 0

        Dim progressValue As Integer = -1
        Dim finished As Boolean
        Dim totalDurationSec As Double
        Dim finishedDurationSec As Double
        Dim samplesRead As Long
        Dim samplesInPass As Long
        Dim shouldResample As Boolean
        Dim loopBytes As Integer

        Dim pcm() As Short
        Dim encodedBytes() As Byte
        Dim encodedPcm() As Short

        Dim totalPercent As Integer

        'open audio file
        sourceAudio.OpenFile(inputFilePath, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)

        Dim outFs As FileStream = Nothing
        ' Failures from here until the output stream exists close the source and rethrow, because
        ' outFs is not yet under a Using block.
        Try

        'conversion from other sample rates is not supported
        If (sourceAudio.Frequency = PSqAUDIOFILE2Lib.FrequencyConstants.FQ_44_KHZ) Or (CInt(sourceAudio.nChannels) <> outputChannels) Then
            ' When the source is at FQ_44_KHZ or its channel count differs from outputChannels, it
            ' is read in its own format and destAudio converts each chunk. Otherwise the source is
            ' read directly at 48 kHz with outputChannels, which matches the Opus encoder.
            sourceAudio.SetFormatArray(sourceAudio.Frequency, sourceAudio.nChannels)
            shouldResample = True
        Else
            sourceAudio.SetFormatArray(PSqAUDIOFILE2Lib.FrequencyConstants.FQ_48_KHZ, CType(outputChannels, PSqAUDIOFILE2Lib.ChannelsConstants))
        End If

        If startOffsetTicks > -1 Then
            ' The position is seconds times the numeric value of sourceAudio.Frequency; for
            ' example, 2.5 s with a value F gives 2.5×F. Zero or less skips the seek.
            startOffsetBytes = CType(TimeSpan.FromTicks(startOffsetTicks).TotalSeconds * CInt(sourceAudio.Frequency), Long)
            If startOffsetBytes > 0 Then
                sourceAudio.SeekFile(CInt(startOffsetBytes), PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)
            End If
        End If

        If endOffsetTicks > -1 Then
            If endOffsetTicks > startOffsetTicks Then
                endOffsetBytes = CType(TimeSpan.FromTicks(endOffsetTicks).TotalSeconds * CInt(sourceAudio.Frequency), Long)
            End If
        End If

        ' This value is the progress denominator and is compared with finished seconds times 1000.
        ' With an end offset it is the span divided by the frequency value, times 1000. With only
        ' a start, that start, converted the same way, is subtracted from Duration.
        If endOffsetBytes > 0 Then
            totalDurationSec = CType(endOffsetBytes - startOffsetBytes, Double) / CInt(sourceAudio.Frequency) * 1000
        ElseIf startOffsetBytes > 0 Then
            totalDurationSec = sourceAudio.Duration - CType(startOffsetBytes, Double) / CInt(sourceAudio.Frequency) * 1000
        Else
            totalDurationSec = sourceAudio.Duration
        End If

        If shouldResample = True Then
            destAudio = New PSqAUDIOCOMPRESS2Lib.AudioCompress2
            destAudio.SetFormatArray(CType(sourceAudio.Frequency, PSqAUDIOCOMPRESS2Lib.FrequencyConstants), CType(sourceAudio.nChannels, PSqAUDIOCOMPRESS2Lib.ChannelsConstants))
            ' The source format is the converter's input, and 16-bit 48 kHz PCM with
            ' outputChannels is its output.
            destAudio.SetFormatPCM(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, CType(outputChannels, PSqAUDIOCOMPRESS2Lib.ChannelsConstants), PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
            destAudio.SetFormatArray(CType(sourceAudio.Frequency, PSqAUDIOCOMPRESS2Lib.FrequencyConstants), CType(sourceAudio.nChannels, PSqAUDIOCOMPRESS2Lib.ChannelsConstants))
            destAudio.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)
        End If

        outFs = New FileStream(outputFilePath, FileMode.Create)
        Catch
            sourceAudio.CloseFile()
            Throw
        End Try

        Using outFs

            Try

                Dim opusEncoder As OpusEncoder = New OpusEncoder(48000, outputChannels, OpusApplication.OPUS_APPLICATION_AUDIO)
                If (encoderComplexity >= 0) And (encoderComplexity <= 10) Then
                    opusEncoder.Complexity = encoderComplexity
                Else
                    opusEncoder.Complexity = 10
                End If
                ' For example, the default of 128 becomes 131072 after the multiplication by 1024.
                opusEncoder.Bitrate = ModGeneral.ToRange(outputBitRate, 6, 510) * 1024

                oggOut = New OpusOggWriteStream(opusEncoder, outFs)

                loopBytes = CInt(sourceAudio.Frequency)

                Do

                    'limit read size to given end offset
                    If endOffsetBytes > 0 Then
                        ' This truncates the last chunk: with start 1000, samplesRead 4000, chunk
                        ' 2000 and end 6000, the sum 7000 >= 6000, so the chunk shrinks to 1000
                        ' and the loop ends after this pass. Without an end offset, finished stays
                        ' False and only an empty or missing read exits.
                        If startOffsetBytes + samplesRead + loopBytes >= endOffsetBytes Then
                            loopBytes = CInt(endOffsetBytes - (startOffsetBytes + samplesRead))
                            finished = True
                        End If
                    End If

                    'read raw data from source file
                    If loopBytes <= 0 Then Exit Do
                    pcm = CType(sourceAudio.ReadFile(loopBytes), Short())
                    If pcm Is Nothing Then Exit Do
                    If pcm.Length = 0 Then Exit Do

                    'update samples read (data/channel_count)
                    samplesInPass = CType(pcm.Length / CInt(sourceAudio.nChannels), Long)
                    ' samplesInPass divides the interleaved sample count by the channel count,
                    ' giving samples per channel.
                    samplesRead += samplesInPass

                    'update finished seconds
                    finishedDurationSec += (CType(samplesInPass / CInt(sourceAudio.Frequency), Double))

                    'configured pause between passes
                    Thread.Sleep(opusEncoderDelay)

                    ' Converted output arrives as bytes, so encodedPcm gets length/2 shorts (1920
                    ' bytes become 960) and BlockCopy reinterprets the bytes as 16-bit samples.
                    If shouldResample = True Then

                        'convert to 48khz 16bit pcm
                        encodedBytes = CType(destAudio.EncodeArray(pcm), Byte())
                        ReDim encodedPcm(CInt(encodedBytes.Length / 2 - 1))
                        Buffer.BlockCopy(encodedBytes, 0, encodedPcm, 0, encodedBytes.Length)

                        oggOut.WriteSamples(encodedPcm, 0, encodedPcm.Length)

                    Else

                        oggOut.WriteSamples(pcm, 0, pcm.Length)

                    End If

                    'update progress
                    totalPercent = CInt(ModGeneral.ToRange(finishedDurationSec * 1000 / totalDurationSec * 100, 0.0R, 100.0R))
                    ' Progress is raised only when the percent changes, not on every pass.
                    If totalPercent <> progressValue Then
                        RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(totalPercent, Nothing))
                        progressValue = totalPercent
                    End If

                Loop While Not finished

                Return True

            Catch ex As Exception

                ' Exceptions from reading, converting or writing surface only as False; the
                ' Finally block still runs.
                Return False

            Finally

                ' This runs after success and after failure. Because the Finally block runs before
                ' Using disposes outFs, Finish still writes into an open stream. A final 100 is
                ' raised if the last report was lower, so listeners also see completion after a
                ' failure.
                sourceAudio.CloseFile()
                If oggOut IsNot Nothing Then
                    oggOut.Finish()
                    oggOut = Nothing
                End If

                If progressValue < 100 Then RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(100, Nothing))

            End Try

        End Using

    End Function

End Class
End Namespace
