' Builds, validates and reads waveform peak files that sit beside audio files, each made of a
' fixed 256-byte header followed by interleaved Short peak values. Peak files come from two
' sources: ScanAudioFile, which reads a whole audio file through the NCTFile object, or the
' realtime methods, which take PCM blocks as they arrive from Create through Write to Close. Each
' open file is held in a PeakFileConnectionClass, whose Header is written first as a placeholder
' and written again with the final counts and levels when CloseFileConnection keeps the file.
' Writes go to a ".ppk.tmp" file that is moved over the final ".ppk" name only on a kept close.
' After a successful read or write, the public view of the data lives in _CurrentHeader and
' _PeakSamples, which the index-conversion and GetSamples methods depend on.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports GaldeLio.Common5

''' <summary>
''' Holds the last error code, the current header and the in-memory peak values between calls, so
''' one instance serves one peak file at a time; the Scanning and ProgressDescription properties
''' notify bound listeners through INotifyPropertyChanged.
''' </summary>
Public Class PeakFile
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for the given property name; the property setters below call it only
    ''' when the stored value actually changes.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Fallback tolerance in seconds used by CheckPeakFileValidInternal when the stored audio
    ''' modification time is more than 5 seconds off.
    ''' </summary>
    Const MODIFIED_THRESHOLD_SECS As Short = 30
    ''' <summary>
    ''' Number of audio frames folded into each stored peak value when a header is initialised; for
    ''' example 44100 frames of audio give 88 whole peak entries per channel.
    ''' </summary>
    Const DEFSAMPLEINTERVAL As Integer = 500
    ''' <summary>
    ''' Header version written into new headers; CheckPeakFileValidInternal rejects any file whose
    ''' stored version is lower than this value.
    ''' </summary>
    Private Const PEAKFILEHDR_VERSION As Single = 1.000002

    ''' <summary>
    ''' Set by most public operations and by CloseFileConnection when the final rename fails, so it
    ''' reflects the most recent outcome rather than only one method's result.
    ''' </summary>
    Private _LastErrorCode As PeakFileErrorEnum
    Private _Scanning As Boolean

    Public ReadOnly Property LastErrorCode() As PeakFileErrorEnum
        Get
            Return _LastErrorCode
        End Get
    End Property


    ''' <summary>
    ''' Maps the last error code to a user-facing message; Ok maps to an empty string, and any code
    ''' outside the enum falls through to a message that includes the raw number.
    ''' </summary>
    Public ReadOnly Property LastErrorDescription() As String
        Get
            Select Case _LastErrorCode
                Case PeakFileErrorEnum.Cancelled
                    Return "The process was cancelled"
                Case PeakFileErrorEnum.InvalidAudioFile
                    Return "The audio file was not valid"
                Case PeakFileErrorEnum.InvalidPeakFile
                    Return "The waveform peak file was not valid"
                Case PeakFileErrorEnum.Ok
                    Return ""
                Case PeakFileErrorEnum.OpenAudioFileFail
                    Return "The audio file could not be opened"
                Case PeakFileErrorEnum.OpenDestFileFail
                    Return "The waveform peak file could not be opened"

                Case Else
                    Return "Unknown problem, the code was " & _LastErrorCode
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Opens the audio file for reading and copies its size, modification time, channel count, rate
    ''' and sample count into the connection's header; returns 0 on success and -1 when the file is
    ''' empty, missing or cannot be opened.
    ''' </summary>
    Private Function OpenAudioFileRead(ByRef fileConnection As PeakFileConnectionClass) As Integer


        With fileConnection
            ' A length of zero or less is rejected before the audio object is created.
            If GetFileLength(.AudioFileName) <= 0 Then Return -1

            Try
                ' On an open failure the field is reset to Nothing, so CloseFileConnection will
                ' not try to close a half-opened object.
                .NCTFile = New QuareRaAUDIOFILE2Lib.AudioFile2
                CType(.NCTFile, QuareRaAUDIOFILE2Lib.IAudioFile2).OpenFile(.AudioFileName, QuareRaAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, QuareRaAUDIOFILE2Lib.FlagOpen.READ)
            Catch ex As Exception
                .NCTFile = Nothing
                Return -1
            End Try

            ' These values are what CheckPeakFileValidInternal later compares against the audio
            ' file to decide whether a rescan is needed.
            .Header.AudioLastModifiedUtc = File.GetLastWriteTimeUtc(.AudioFileName)
            .Header.AudioFileSize = GetFileLength(.AudioFileName)
            .Header.LastUpdatedUtc = Now.ToUniversalTime

            ' The audio channel count and sample count set here drive the scan loop in
            ' ScanAudioFile.
            .Header.AudioChannels = .NCTFile.nChannels
            .Header.AudioSampleRate = .NCTFile.Frequency
            .Header.AudioNumberSamples = .NCTFile.nSamples


        End With

        Return 0
    End Function


    ''' <summary>
    ''' Creates the peak file for writing and writes a placeholder header; the real values are
    ''' written over it by CloseFileConnection. Writing goes to TempWriteFileName when one is set,
    ''' otherwise straight to PeakFileName.
    ''' </summary>
    Private Function OpenPeakFileWrite(ByRef tyFile As PeakFileConnectionClass) As PeakFileErrorEnum


        With tyFile

            ' For example, with PeakFileName "x\Peakfiles\a.ppk" and TempWriteFileName
            ' "x\Peakfiles\a.ppk.tmp", the data is written to the .tmp file.
            Dim strFilename As String = IIf(.TempWriteFileName > "", _
                .TempWriteFileName, _
                .PeakFileName _
            )
            If strFilename = "" Then Return PeakFileErrorEnum.InvalidPeakFile

            ' Both the old final file and any leftover temp file are removed first, so a stale
            ' peak file cannot be mistaken for the new one while writing is in progress.
            If GetFileLength(.PeakFileName) >= 0 Then
                Try : GeneralEx.DFSDelete(.PeakFileName)
                Catch ex As Exception
                    Return PeakFileErrorEnum.OpenDestFileFail
                End Try
            End If

            If GetFileLength(.TempWriteFileName) >= 0 Then
                Try : GeneralEx.DFSDelete(.TempWriteFileName)
                Catch ex As Exception
                    Return PeakFileErrorEnum.OpenDestFileFail
                End Try
            End If

            ' The mode is set before opening so that CloseFileConnection knows it must rewrite the
            ' header at offset 0.
            .PeakFileOpenMode = PeakFileConnectionClass.ScanFileModeEnum.Write
            Try
                ' FileMode.Create truncates any existing file, so the peak data always starts
                ' directly after the new header.
                Dim fileStream As FileStream = File.Open(strFilename, FileMode.Create)
                .FileBinaryWriter = New BinaryWriter(fileStream)
                GeneralEx.SetTemporaryFileAttribute(strFilename)

            Catch ex As Exception
                Return PeakFileErrorEnum.OpenDestFileFail
            End Try


            'write the file header section
            Try
                ' The header is serialized to the same 256-byte layout that readers deserialize,
                ' so peak values begin at byte 256.
                Dim content() As Byte = StructTools.RawSerialize(tyFile.Header)
                .FileBinaryWriter.Write(content)
            Catch ex As Exception
                ' On failure the writer is closed and cleared here, because the caller's cleanup
                ' only flushes writers it still finds set.
                ReportError($"opening the PeakFile '{strFilename}' to write peak values to ", ex, False)
                .FileBinaryWriter.Close()
                .FileBinaryWriter = Nothing
                Return PeakFileErrorEnum.OpenDestFileFail
            End Try

        End With

        Return PeakFileErrorEnum.Ok
    End Function

    ''' <summary>
    ''' Opens an existing peak file, reads its 256-byte header into the connection and refreshes
    ''' _CurrentHeader; the reader is left positioned at the first peak value for
    ''' ReadPeakFileInternal.
    ''' </summary>
    Private Function OpenPeakFileRead(ByRef fileConnection As PeakFileConnectionClass) As PeakFileErrorEnum

        With fileConnection
            If .PeakFileName = "" Then Return PeakFileErrorEnum.InvalidPeakFile
            ' An empty file is rejected as an invalid peak file.
            If GetFileLength(.PeakFileName) <= 0 Then Return PeakFileErrorEnum.InvalidPeakFile

            Try
                Dim newStream As FileStream = File.OpenRead(.PeakFileName)
                .FileBinaryReader = New BinaryReader(newStream)

                ' The buffer size matches the packed size of PeakFileHeaderFileStruct, so exactly
                ' one header is consumed.
                Dim content(255) As Byte
                .FileBinaryReader.Read(content, 0, content.Length)
                .Header = StructTools.RawDeserialize(Of PeakFileHeaderFileStruct)(content, 0)


            Catch ex As Exception
                Return PeakFileErrorEnum.InvalidPeakFile

            End Try

            ' _CurrentHeader is refreshed from the file before the peak values are loaded, so
            ' callers see the header even when loading the values fails later.
            UpdateCurrentHeader(fileConnection.Header)


            'probably do not need to do any more
            .PeakFileOpenMode = PeakFileConnectionClass.ScanFileModeEnum.Read

        End With

        Return PeakFileErrorEnum.Ok
    End Function
    ''' <summary>
    ''' Releases everything a connection holds. With keepPeakFile, a written file gets its final
    ''' header rewritten at offset 0 and any temp file is moved over PeakFileName; without it, the
    ''' file being written is deleted. Errors during close are swallowed, except a failed move,
    ''' which sets _LastErrorCode.
    ''' </summary>
    Private Sub CloseFileConnection(ByVal fileConnection As PeakFileConnectionClass, _
       ByVal keepPeakFile As Boolean)

        With fileConnection
            ' The file to delete on discard is the temp file when one is in use, otherwise the
            ' final peak file.
            Dim strDeleteFile As String = IIf(.TempWriteFileName > "", _
                .TempWriteFileName, _
                .PeakFileName _
            )

            'close the audio file if not already closed
            If .NCTFile IsNot Nothing Then
                Try : .NCTFile.CloseFile()
                Catch ex As Exception
                End Try
                ' Closing the audio object first releases the audio file whether or not the peak
                ' file is kept.
                .NCTFile = Nothing
            End If

            If keepPeakFile Then
                'if we want keep the peakfile, it is a temporary
                If .FileBinaryWriter IsNot Nothing Then
                    Try
                        ' Only connections opened with OpenPeakFileWrite have a stale placeholder
                        ' header, so only those are rewritten.
                        If .PeakFileOpenMode = PeakFileConnectionClass.ScanFileModeEnum.Write Then
                            ' if we have written the peakfile, go back and add the complete header
                            .FileBinaryWriter.Seek(0, SeekOrigin.Begin)

                            ' At this point Header holds the accumulated NumberPeakSamples and
                            ' maximum levels, which replace the zeros written at open time.
                            Dim content() As Byte = StructTools.RawSerialize(fileConnection.Header)
                            .FileBinaryWriter.Write(content)
                        End If

                        .FileBinaryWriter.Flush()
                        .FileBinaryWriter.Close()
                        .FileBinaryWriter.Dispose()

                    Catch ex As Exception
                    Finally
                        .FileBinaryWriter = Nothing
                    End Try
                End If

                ' The move happens only after the writer is closed, because the open handle would
                ' otherwise block the rename; read-only connections have an empty
                ' TempWriteFileName and skip this step.
                If .TempWriteFileName > "" Then
                    Try
                        System.IO.File.Move(fileConnection.TempWriteFileName, .PeakFileName)
                    Catch ex As Exception
                        _LastErrorCode = PeakFileErrorEnum.InvalidPeakFile
                    End Try
                End If
            Else
                ' Only the writer is flushed and closed on this path, because the file it writes
                ' to is about to be deleted.
                If strDeleteFile > "" Then
                    If .FileBinaryWriter IsNot Nothing Then
                        Try
                            .FileBinaryWriter.Flush()
                            .FileBinaryWriter.Close()
                            .FileBinaryWriter.Dispose()

                        Catch ex As Exception
                        Finally
                            .FileBinaryWriter = Nothing
                        End Try
                    End If
                    Try
                        GeneralEx.DFSDelete(strDeleteFile)
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' The reader is closed on both paths, so a connection opened for reading is released
            ' even when a discard is requested.
            If .FileBinaryReader IsNot Nothing Then
                Try
                    .FileBinaryReader.Close()
                    .FileBinaryReader.Dispose()
                Catch ex As Exception
                Finally
                    .FileBinaryReader = Nothing
                End Try
            End If

        End With
    End Sub

    ''' <summary>
    ''' Public copy of the header for the file most recently read or written; the conversion methods
    ''' and GetSamples rely on its SamplingInterval and AudioChannels.
    ''' </summary>
    Private _CurrentHeader As PeakFileHeaderStructure

    ''' <summary>
    ''' True while a scan or a realtime peak file is in progress; change notification lets bound UI
    ''' react.
    ''' </summary>
    Public Property Scanning() As Boolean
        Get
            Return _Scanning
        End Get
        Set(value As Boolean)
            If Not _Scanning.Equals(value) Then
                _Scanning = value
                NotifyPropertyChanged("Scanning")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies the on-disk header into the public structure. The Double sample count is clamped into
    ''' the Int32 range, and LastUpdatedUtc is not carried across.
    ''' </summary>
    Private Sub UpdateCurrentHeader(ByVal header As PeakFileHeaderFileStruct)
        _CurrentHeader = New PeakFileHeaderStructure

        With _CurrentHeader
            .AudioChannels = header.AudioChannels
            .AudioFileSize = header.AudioFileSize
            .AudioLastModifiedUtc = header.AudioLastModifiedUtc

            ' ToRange limits the count to the Int32 range before the assignment, so a very large
            ' stored count stays within the public field's range.
            .AudioNumberSamples = ToRange(header.AudioNumberSamples, Int32.MinValue, Int32.MaxValue)
            .AudioSampleRate = header.AudioSampleRate

            .HeaderVersion = header.HeaderVersion
            .MaxLeftLevel = header.MaxLeftLevel
            .MaxRightLevel = header.MaxRightLevel
            .NumberPeakSamples = header.NumberPeakSamples
            .SamplingInterval = header.SamplingInterval
        End With
    End Sub

    Public ReadOnly Property CurrentHeader() As PeakFileHeaderStructure
        Get
            Return _CurrentHeader
        End Get
    End Property

    Private _ProgressDescription As String
    ''' <summary>
    ''' Progress text for binding; the setter also notifies whenever the stored text is Nothing, so
    ''' the first assignment always raises the event.
    ''' </summary>
    Public Property ProgressDescription() As String
        Get
            Return _ProgressDescription
        End Get
        Set(value As String)
            ' OrElse keeps Equals from being called on a Nothing string.
            If _ProgressDescription Is Nothing OrElse _
                Not _ProgressDescription.Equals(value) Then
                _ProgressDescription = value
                NotifyPropertyChanged("ProgressDescription")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Builds a peak file from an audio file and then loads it into _CurrentHeader and
    ''' _PeakSamples. An existing valid peak file is reused unless forceScan is set. Errors are
    ''' returned as well as stored in _LastErrorCode, and a generated peak file name is passed back
    ''' through the ByRef argument.
    ''' </summary>
    Public Function ScanAudioFile(audioFilename As String, _
                                  Optional ByRef peakFilename As String = "", _
                                  Optional forceScan As Boolean = False, _
                                  Optional iProgress As IProgress(Of ProgressReason) = Nothing) As PeakFileErrorEnum
        Dim scanDebugMode As DebugMode = DebugMode.Normal
        EnterMethod2(scanDebugMode, String.Format("audioFilename '{0}', peakFileName '{1}', forceScan {2}", _
                                              audioFilename, _
                                              peakFilename, _
                                              forceScan.ToString), _
                          "ScanAudioFile")

        ' Every early return below sets Scanning back to False so listeners do not see a scan
        ' stuck in progress.
        Scanning = True
        Dim percent As Double
        Dim progress As New ProgressClass

        ' A missing or empty audio file is rejected before any peak file name is derived or any
        ' directory is created.
        If GetFileLength(audioFilename) <= 0 Then
            _LastErrorCode = PeakFileErrorEnum.InvalidAudioFile
            Scanning = False
            ExitMethod2(DebugMode.Normal, "audiofile missing/empty", "ScanAudioFile")
            Return _LastErrorCode
        End If

        ' The derived name is written back to the caller through the ByRef parameter.
        If peakFilename = "" Then
            peakFilename = GetPeakFilename(audioFilename)
            If peakFilename = "" Then
                _LastErrorCode = PeakFileErrorEnum.InvalidAudioFile
                Scanning = False
                ExitMethod2(DebugMode.Normal, "couldn't get a peakfile name", "ScanAudioFile")
                Return _LastErrorCode
            End If
        End If

        ' The Peakfiles folder may not exist yet; CreateDirectory does nothing if it already
        ' exists.
        Try
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(peakFilename))
        Catch ex As Exception
            _LastErrorCode = PeakFileErrorEnum.OpenDestFileFail
            Scanning = False
            ExitMethod2(DebugMode.Normal, "couldn't create Peakfiles directory", "ScanAudioFile")
            Return _LastErrorCode
        End Try

        ' determine the peakfile filename as we may need to write to it first (it will be renamed later)
        Dim tempPeakFilename As String = Path.ChangeExtension(peakFilename, ".ppk.tmp")
        ' For example, "a.ppk" gives the temp name "a.ppk.tmp", which is moved to "a.ppk" only
        ' when the scan finishes without being cancelled.
        Dim fileConnection As New PeakFileConnectionClass(audioFilename, peakFilename)
        fileConnection.TempWriteFileName = tempPeakFilename

        ' A peak file that still matches the audio size and modification time is kept without
        ' rescanning.
        If Not forceScan Then
            If CheckPeakFileValidInternal(fileConnection) Then
                _LastErrorCode = PeakFileErrorEnum.Ok
                Scanning = False
                ExitMethod2(DebugMode.Normal, "failed CheckPeakFileValid", "ScanAudioFile")
                Return _LastErrorCode
            End If
        End If

        Dim returnCode As Integer
        ' The audio file must be opened first, because it fills the header fields that
        ' OpenPeakFileWrite writes as the placeholder.
        returnCode = OpenAudioFileRead(fileConnection)
        If returnCode <> 0 Then
            _LastErrorCode = PeakFileErrorEnum.OpenAudioFileFail
            Scanning = False
            ExitMethod2(DebugMode.Normal, "failed to OpenAudioFileRead", "ScanAudioFile")
            Return _LastErrorCode
        End If

        returnCode = OpenPeakFileWrite(fileConnection)
        If returnCode <> 0 Then
            _LastErrorCode = PeakFileErrorEnum.OpenDestFileFail

            ' The audio file is already open at this point, so the connection is closed to release
            ' it.
            CloseFileConnection(fileConnection, False)
            Scanning = False
            ExitMethod2(DebugMode.Normal, "failed to OpenPeakFileWrite", "ScanAudioFile")
            Return _LastErrorCode
        End If

        Dim blnError As Boolean

        With fileConnection

            ' The header's SamplingInterval here is DEFSAMPLEINTERVAL, set when the connection
            ' constructor initialised the header.
            Dim numberChannels As Short = .Header.AudioChannels
            Dim numberTotalSamples As Long = .Header.AudioNumberSamples
            Dim numberReadSamples As Long

            Append("Setting ScanStarted", DebugMode.Normal, DebugIndent.None)
            progress.SetStarted()
            If iProgress IsNot Nothing Then iProgress.Report(New ProgressReason(progress, ProgressReason.ReasonEnum.Started))

            numberReadSamples = 0
            blnError = False
            Try
                ' The loop ends when all frames are read, when the reader returns nothing, or when
                ' cancellation is requested through progress.Cancel.
                While numberReadSamples < numberTotalSamples And Not progress.Cancel
                    ' Reads about eight seconds per pass, rounded up to a whole multiple of the
                    ' interval: at 44100 Hz with an interval of 500, 44100*8\500 = 705, plus 1 is
                    ' 706, times 500 gives 353000.
                    Dim totalSampleRead As Integer = (.GetSamplesPerSecond() * 8 \ .Header.SamplingInterval + 1) * .Header.SamplingInterval
                    ' The last pass is shortened to the frames that remain; for example, 10000
                    ' remaining frames cap the request at 10000.
                    If numberReadSamples + totalSampleRead > numberTotalSamples Then totalSampleRead = numberTotalSamples - numberReadSamples
                    If totalSampleRead <= 0 Then Exit While
                    Dim samplesRead() As Short = .ReadSamples(totalSampleRead)
                    If samplesRead.Count <= 0 Then Exit While

                    ' The count returned holds values for all channels together, so dividing by
                    ' the channel count gives frames; for example, 4000 stereo values are 2000
                    ' frames.
                    Dim valueCount As Integer = samplesRead.Count / numberChannels
                    Dim lngIndex As Integer
                    Dim accumulatedSampleLeft, accumulatedSampleRight As Short

                    Dim maxIndex As Integer = samplesRead.Count - 1
                    ' The step skips a whole interval of interleaved values, so each peak entry is
                    ' the first frame of its interval; stereo with an interval of 500 steps 1000
                    ' values at a time.
                    Dim increment As Integer = .Header.SamplingInterval * numberChannels

                    lngIndex = 0
                    While lngIndex <= maxIndex
                        'work out min or max to save
                        accumulatedSampleLeft = ToRange(Math.Abs(CInt(samplesRead(lngIndex))), 0, Short.MaxValue)
                        ' Math.Abs is taken on an Integer, so -32768 becomes 32768, and ToRange
                        ' then clamps it to 32767 before storing it as a Short.
                        If accumulatedSampleLeft > .Header.MaxLeftLevel Then
                            .Header.MaxLeftLevel = accumulatedSampleLeft
                        End If
                        .FileBinaryWriter.Write(accumulatedSampleLeft)


                        ' For stereo the right value is the next interleaved sample, so the file
                        ' stores left and right pairs; for mono it stores one value per entry.
                        If numberChannels > 1 Then
                            accumulatedSampleRight = ToRange(Math.Abs(CInt(samplesRead(lngIndex + 1))), 0, Short.MaxValue)
                            If accumulatedSampleRight > .Header.MaxRightLevel Then
                                .Header.MaxRightLevel = accumulatedSampleRight
                            End If
                            .FileBinaryWriter.Write(accumulatedSampleRight)
                        End If

                        ' NumberPeakSamples counts entries per channel, not Short values, so a
                        ' stereo file holds twice this many values.
                        .Header.NumberPeakSamples += 1

                        lngIndex += increment
                    End While
                    ' Progress is tracked in frames so that it can be compared with
                    ' AudioNumberSamples.
                    numberReadSamples += valueCount

                    Dim newPercent As Double = (100 * (CDbl(numberReadSamples) / CDbl(numberTotalSamples)))
                    ' Progress is reported only when the percentage has moved by at least the 0.5
                    ' tolerance given to IsNumberNear, which limits how often the progress
                    ' callback fires.
                    If Not IsNumberNear(newPercent, percent, 0.5) Then
                        percent = newPercent
                        progress.CurrentActionProgress = newPercent
                        If iProgress IsNot Nothing Then iProgress.Report(New ProgressReason(progress, ProgressReason.ReasonEnum.Progress))
                        If progress.Cancel Then Exit While
                    End If
                End While

                ' A cancelled scan reports Cancelled, and the close call below then discards the
                ' partial temp file.
                If progress.Cancel Then
                    _LastErrorCode = PeakFileErrorEnum.Cancelled
                Else
                    _LastErrorCode = PeakFileErrorEnum.Ok
                    progress.CurrentActionProgress = 100
                    If iProgress IsNot Nothing Then iProgress.Report(New ProgressReason(progress, ProgressReason.ReasonEnum.Progress))
                End If

                ' Passing Not progress.Cancel keeps and renames the file only for a finished scan.
                CloseFileConnection(fileConnection, Not progress.Cancel)

            Catch ex As Exception
                blnError = True
                ReportError("creating the Peak file", ex, True)
                _LastErrorCode = PeakFileErrorEnum.OpenDestFileFail
                ' On an exception the partial file is deleted, so no half-written peak file is
                ' left under the final name.
                CloseFileConnection(fileConnection, False)
            End Try

            ' After a successful scan the file just written is read back, which fills
            ' _CurrentHeader and _PeakSamples for the caller.
            If Not progress.Cancel And Not blnError Then
                'try to read the peak file extents
                ReadPeakFile(.PeakFileName)
            End If
            progress.SetFinished()
            If iProgress IsNot Nothing Then iProgress.Report(New ProgressReason(progress, ProgressReason.ReasonEnum.Finished))
        End With
        Scanning = False
        ExitMethod2(DebugMode.Normal, "result:" & _LastErrorCode.ToString, "ScanAudioFile")
        Return _LastErrorCode
    End Function


    ''' <summary>
    ''' Peak values for the current file, interleaved left and right for stereo; filled from disk by
    ''' ReadPeakFileInternal or appended to by WriteRealtimePeakFile.
    ''' </summary>
    Private _PeakSamples() As Short

    ''' <summary>
    ''' Loads the peak file that belongs to an audio file; when it is missing or out of date, it is
    ''' rebuilt with a forced scan only if autoCreate is set.
    ''' </summary>
    Public Function ReadAudioPeakFile(ByVal audioFilename As String, _
        ByVal autoCreate As Boolean) As PeakFileErrorEnum

        If GetFileLength(audioFilename) <= 0 Then
            _LastErrorCode = PeakFileErrorEnum.InvalidAudioFile
            Return _LastErrorCode
        End If


        Dim fileConnection As New PeakFileConnectionClass(audioFilename, _
            GetPeakFilename(audioFilename))

        With fileConnection
            ' The same size and modification-time check used by ScanAudioFile decides whether the
            ' existing file can be used.
            If Not CheckPeakFileValidInternal(fileConnection) Then

                If Not autoCreate Then
                    Return PeakFileErrorEnum.InvalidPeakFile
                End If

                ' forceScan is True because the validity check has just failed; the scan's own
                ' read-back is then followed by the read below.
                Dim returncode As PeakFileErrorEnum = ScanAudioFile(.AudioFileName, .PeakFileName, True)
                If returncode <> PeakFileErrorEnum.Ok Then
                    _LastErrorCode = returncode
                    Return returncode
                End If
            End If
        End With

        ' Reads through a fresh connection so that _CurrentHeader and _PeakSamples match the file
        ' now on disk.
        _LastErrorCode = ReadPeakFileInternal(fileConnection)
        If _LastErrorCode <> PeakFileErrorEnum.Ok Then
            Return _LastErrorCode
        End If

        Return _LastErrorCode
    End Function


    Public Function ReadPeakFile(ByVal peakFilename As String) As PeakFileErrorEnum
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' this function is for special use only when the audio file
        ' has been moved. The audio file name AND path will not be put
        ' in the file
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


        Dim fileConnection As New PeakFileConnectionClass("", peakFilename)
        ' The audio name is left empty, so no audio file is opened or checked; only the peak file
        ' is read.
        Dim result As PeakFileErrorEnum = ReadPeakFileInternal(fileConnection)
        If result = PeakFileErrorEnum.Ok Then Return PeakFileErrorEnum.Ok
        Return result
    End Function
    ''' <summary>
    ''' Reads the header and all remaining bytes into _PeakSamples; on a failed open it returns
    ''' OpenDestFileFail rather than the error code from the open.
    ''' </summary>
    Private Function ReadPeakFileInternal(ByVal fileConnection As PeakFileConnectionClass) As PeakFileErrorEnum
        If fileConnection Is Nothing Then Return PeakFileErrorEnum.InvalidPeakFile

        ' OpenPeakFileRead returns Ok, which is 0, on success, so any nonzero code means failure.
        Dim returnCode As Integer = OpenPeakFileRead(fileConnection)
        If returnCode <> 0 Then
            _LastErrorCode = PeakFileErrorEnum.OpenDestFileFail

            CloseFileConnection(fileConnection, False)
            Return _LastErrorCode
        End If

        'read it in
        With fileConnection
            If .FileBinaryReader IsNot Nothing Then
                ' Everything after the header is peak data; for example, a 256-byte header
                ' followed by 8000 bytes yields 4000 Short values.
                Dim available As Long = .FileBinaryReader.BaseStream.Length - .FileBinaryReader.BaseStream.Position
                Dim content() As Byte = .FileBinaryReader.ReadBytes(available)

                'convert the peak values (short samples) into values
                ReDim _PeakSamples(((content.Length / 2) - 1))
                ' BlockCopy copies the raw little-endian bytes straight into the Short array with
                ' no per-value conversion.
                System.Buffer.BlockCopy(content, 0, _PeakSamples, 0, content.Count)
            End If
            ' The header is applied again after the values are loaded, so it stays in step with
            ' them.
            UpdateCurrentHeader(.Header)
        End With

        ' Closing with keepPeakFile True avoids the delete path; with no writer and no temp name,
        ' this only closes the reader.
        CloseFileConnection(fileConnection, True)

        _LastErrorCode = PeakFileErrorEnum.Ok
        Return _LastErrorCode
    End Function
    ''' <summary>
    ''' Integer division maps an audio frame index to its peak entry; with an interval of 500, frame
    ''' 1234 maps to entry 2. A missing interval returns Nothing, which becomes 0 for Long.
    ''' </summary>
    Public Function ConvertAudioSampleIndexToPeakSampleIndex(ByVal audioSampleIndex As Long) As Long
        With _CurrentHeader
            If .SamplingInterval <= 0 Then Return Nothing
            Return audioSampleIndex \ .SamplingInterval
        End With
    End Function
    ''' <summary>
    ''' This is the reverse of the mapping above; with an interval of 500, entry 2 starts at frame
    ''' 1000.
    ''' </summary>
    Public Function ConvertPeakSampleIndexToAudioSampleIndex(ByVal peakSampleIndex As Long) As Long
        With _CurrentHeader
            If .SamplingInterval <= 0 Then Return Nothing
            Return peakSampleIndex * .SamplingInterval
        End With
    End Function
    ''' <summary>
    ''' Truncates down to the start of the containing interval; with an interval of 500, frame 1234
    ''' becomes 1000.
    ''' </summary>
    Public Function RoundAudioSampleIndexToPeakIndexBoundary(ByVal audioSampleIndex As Long) As Long
        With _CurrentHeader
            If .SamplingInterval <= 0 Then Return Nothing
            Return (audioSampleIndex \ .SamplingInterval) * .SamplingInterval
        End With
    End Function
    ''' <summary>
    ''' Copies the peak values that cover an audio frame range into arrSamples, interleaved by
    ''' channel; returns False when there is no header or when the range starts beyond the loaded
    ''' data.
    ''' </summary>
    Public Function GetSamples(ByVal startSample As Long, ByVal numberSamples As Long, _
        ByRef arrSamples As Short()) As Boolean
        If _CurrentHeader.AudioChannels = 0 Then Return False
        Dim lngStartPeakSample, lngNumberPeakSamples As Long
        With _CurrentHeader
            lngStartPeakSample = ConvertAudioSampleIndexToPeakSampleIndex(startSample)
            ' Entries are interleaved, so the entry index is multiplied by the channel count to
            ' get the array offset; stereo entry 2 starts at value 4.
            lngStartPeakSample *= .AudioChannels
            lngNumberPeakSamples = ConvertAudioSampleIndexToPeakSampleIndex(numberSamples)
            ' At least two entries per channel are returned so that even a very short range can be
            ' drawn; with stereo, 500 frames at interval 500 give 1 entry, raised to 2, which is 4
            ' values.
            lngNumberPeakSamples = Max(lngNumberPeakSamples, 2)
            lngNumberPeakSamples *= .AudioChannels

            ' The count is trimmed to the end of _PeakSamples; if the start lies past the end, the
            ' count becomes zero or less and the method returns False.
            If lngStartPeakSample + lngNumberPeakSamples > _PeakSamples.Count Then _
               lngNumberPeakSamples = _PeakSamples.Count - lngStartPeakSample
        End With

        If lngNumberPeakSamples <= 0 Then Return False

        ' The array passed in is replaced with one sized exactly to the returned values.
        ReDim arrSamples(lngNumberPeakSamples - 1)
        Array.Copy(_PeakSamples, lngStartPeakSample, arrSamples, 0, lngNumberPeakSamples)

        Return True
    End Function

#Region "RealTime Peakfiles"

    ''' <summary>
    ''' Open realtime connection; it is set by CreateRealtimePeakFile and cleared by
    ''' CloseRealTimePeakFile, and WriteRealtimePeakFile does nothing while it is Nothing.
    ''' </summary>
    Private _RealtimeFileConnection As PeakFileConnectionClass
    ''' <summary>
    ''' TotalNumberPeakSamples carries the length of _PeakSamples after the write, with all channels
    ''' counted.
    ''' </summary>
    Public Class RealtimePeakFileSamplesWrittenEventArgs
        Inherits EventArgs
        Public Sub New(totalNumberSamples As Integer)
            TotalNumberPeakSamples = totalNumberSamples
        End Sub
        Public TotalNumberPeakSamples As Integer
    End Class

    Public Event RealtimePeakFileCreated(sender As PeakFile, e As EventArgs)
    Public Event RealtimePeakFileSamplesWritten(sender As PeakFile, e As RealtimePeakFileSamplesWrittenEventArgs)
    Public Event RealtimePeakFileClosed(sender As PeakFile, e As EventArgs)

    ''' <summary>
    ''' Uses the default peak file name and the default temp file name.
    ''' </summary>
    Public Function CreateRealtimePeakFile(ByVal audioFilename As String, audioFormat As AudioFormat) As PeakFileErrorEnum
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' create a realtime peakfile from the audioformat
        '
        ' if the peakfile is not closed, then an unexpected shutdown will conclude
        ' with an invalid peakfile
        '
        ' Set the temporary write attribute so this peakfile is not included in a backup
        ' for the audio file
        '
        '
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Return CreateRealtimePeakFile(audioFilename, audioFormat, "", "")
    End Function
    ''' <summary>
    ''' Uses the default temp file name; a derived peak name is passed back through the ByRef
    ''' argument.
    ''' </summary>
    Public Function CreateRealtimePeakFile(ByVal audioFilename As String, audioFormat As AudioFormat, ByRef peakFilename As String) As PeakFileErrorEnum
        Return CreateRealtimePeakFile(audioFilename, audioFormat, peakFilename, "")
    End Function
    ''' <summary>
    ''' Starts a realtime peak file that is written to a temp file and fed by WriteRealtimePeakFile.
    ''' The header is filled from audioFormat rather than from an existing audio file, and the
    ''' sample count starts at zero.
    ''' </summary>
    Public Function CreateRealtimePeakFile(ByVal audioFilename As String, audioFormat As AudioFormat, Optional ByRef peakFilename As String = "", Optional ByVal temporaryFilename As String = "") As PeakFileErrorEnum

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' create a realtime peakfile from the audioformat
        '
        ' if the peakfile is not closed, then an unexpected shutdown will conclude
        ' with an invalid peakfile
        '
        ' All realtime peakfiles utilise a temporary peakfile. It is not renamed until the file is closed
        '
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If String.IsNullOrWhiteSpace(audioFilename) Then Return PeakFileErrorEnum.InvalidAudioFile

        ' The in-memory peaks are emptied so that they mirror only the file being created.
        _PeakSamples = {}
        Scanning = True

        ' Missing names are derived the same way as in ScanAudioFile.
        If String.IsNullOrWhiteSpace(peakFilename) Then peakFilename = GetPeakFilename(audioFilename)

        Try
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(peakFilename))

        Catch ex As Exception
            _LastErrorCode = PeakFileErrorEnum.OpenDestFileFail
            Scanning = False
            Return _LastErrorCode
        End Try
        'create the temporary file if no temporary filename specified

        If String.IsNullOrWhiteSpace(temporaryFilename) Then temporaryFilename = Path.ChangeExtension(peakFilename, ".ppk.tmp")
        ' A caller-supplied temp file may be in a different folder from the peak file, so its
        ' directory is created separately.
        Try
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(temporaryFilename))

        Catch ex As Exception
            _LastErrorCode = PeakFileErrorEnum.OpenDestFileFail
            Scanning = False
            Return _LastErrorCode
        End Try

        ' The header gets the default interval and version here because nothing is read from disk
        ' for a realtime file.
        Dim fileConnection As New PeakFileConnectionClass(audioFilename, peakFilename)
        With fileConnection
            .TempWriteFileName = temporaryFilename
            With .Header
                .AudioChannels = audioFormat.Channels
                .AudioSampleRate = audioFormat.SampleRate
                .SamplingInterval = DEFSAMPLEINTERVAL
                .HeaderVersion = PEAKFILEHDR_VERSION

            End With
        End With


        ' Any existing peak and temp files are deleted here, and the placeholder header is
        ' written.
        Dim returnCode As Integer = OpenPeakFileWrite(fileConnection)
        If returnCode <> 0 Then
            _LastErrorCode = PeakFileErrorEnum.OpenDestFileFail
            CloseFileConnection(fileConnection, False)
            Scanning = False
            Return _LastErrorCode
        End If

        ' Keeping the connection on the instance is what allows the later write and close calls to
        ' find it.
        _RealtimeFileConnection = fileConnection

        ' _CurrentHeader is set now so that the conversion methods work while data streams in.
        UpdateCurrentHeader(fileConnection.Header)

        RaiseEvent RealtimePeakFileCreated(Me, New EventArgs)

        Return PeakFileErrorEnum.Ok
    End Function
    ''' <summary>
    ''' Appends one block of interleaved PCM values, turns every whole interval of frames buffered
    ''' so far into peak entries, writes them to the file and appends them to _PeakSamples. Partial
    ''' intervals stay in _RealTimeAudioCacheList for the next call.
    ''' </summary>
    Public Function WriteRealtimePeakFile(ByVal pcmArray() As Int16) As Boolean
        If _RealtimeFileConnection Is Nothing Then Return False
        ' An empty block gives an upper bound of -1 and is ignored.
        If pcmArray.GetUpperBound(0) < 0 Then Return False

        With _RealtimeFileConnection
            Dim intSamplingInterval As Integer = .Header.SamplingInterval
            Dim intAudioChannels As Short = .Header.AudioChannels

            ' The cache keeps values that are still short of a full interval from one call to the
            ' next.
            If _RealTimeAudioCacheList Is Nothing Then _RealTimeAudioCacheList = New List(Of Int16)()
            ' The sample count advances by frames; for example, 1024 stereo values add 512.
            .Header.AudioNumberSamples += (pcmArray.Length / intAudioChannels)
            _CurrentHeader.AudioNumberSamples = .Header.AudioNumberSamples
            _RealTimeAudioCacheList.AddRange(pcmArray)

            ' This compares buffered values, not frames, against the interval, so a small block
            ' only adds to the cache and returns True.
            If _RealTimeAudioCacheList.Count < intSamplingInterval Then Return True

            Dim lstNewPeaks As New List(Of Int16)()

            ' Counts whole intervals of frames in the cache; stereo with 2200 values is 1100
            ' frames, which gives 2 intervals at 500.
            Dim cacheIndex As Integer = CType((_RealTimeAudioCacheList.Count / intAudioChannels) \ intSamplingInterval, Int32)
            For i As Integer = 0 To cacheIndex - 1

                ' Each entry takes the first frame of its interval, using the same stepping and
                ' clamping as the scan loop.
                Dim currentIndex As Integer = i * (intSamplingInterval * intAudioChannels)
                Dim maxSampleLeft As Int16 = ToRange(Math.Abs(CInt(_RealTimeAudioCacheList(currentIndex))), 0, Short.MaxValue)
                If maxSampleLeft > .Header.MaxLeftLevel Then .Header.MaxLeftLevel = maxSampleLeft

                .FileBinaryWriter.Write(maxSampleLeft)
                lstNewPeaks.Add(maxSampleLeft)

                If intAudioChannels > 1 Then
                    Dim maxSampleRight As Int16 = ToRange(Math.Abs(CInt(_RealTimeAudioCacheList(currentIndex + 1))), 0, Short.MaxValue)
                    If maxSampleRight > .Header.MaxRightLevel Then .Header.MaxRightLevel = maxSampleRight

                    .FileBinaryWriter.Write(maxSampleRight)
                    lstNewPeaks.Add(maxSampleRight)
                End If

                .Header.NumberPeakSamples += 1

            Next

            ' The public header is updated in place so that readers see the new counts and levels
            ' without a reread.
            _CurrentHeader.NumberPeakSamples = .Header.NumberPeakSamples
            _CurrentHeader.MaxLeftLevel = .Header.MaxLeftLevel
            _CurrentHeader.MaxRightLevel = .Header.MaxRightLevel

            ' Only the consumed values are removed; in the example above, 2000 of 2200 values go
            ' and 200 remain for the next call.
            _RealTimeAudioCacheList.RemoveRange(0, cacheIndex * (intSamplingInterval * intAudioChannels))

            If _PeakSamples Is Nothing Then _PeakSamples = {}
            Dim lngOldIndex As Integer = _PeakSamples.Count
            Dim lngNewIndex As Integer = _PeakSamples.Count + lstNewPeaks.Count
            ' ReDim Preserve grows the array while keeping the earlier peaks, and the new values
            ' are copied onto the end.
            ReDim Preserve _PeakSamples(lngNewIndex - 1)
            Array.Copy(lstNewPeaks.ToArray, 0, _PeakSamples, lngOldIndex, lstNewPeaks.Count)

            ' The event reports the total number of values in _PeakSamples, both channels counted.
            _RealtimeFileConnection.Header.NumberPeakSamples = lngNewIndex \ intAudioChannels
            RaiseEvent RealtimePeakFileSamplesWritten(Me, New RealtimePeakFileSamplesWrittenEventArgs(lngNewIndex))
        End With
        Return True
    End Function
    ''' <summary>
    ''' Options for CloseRealTimePeakFile; by default the file is kept and its temporary attribute
    ''' is cleared.
    ''' </summary>
    Public Class CloseRealTimePeakFileParams
        Public Sub New()
        End Sub
        Public Sub New(deleteFile As Boolean)
            DeletePeakFile = deleteFile
        End Sub
        Public ClearTemporaryAttribute As Boolean = True
        Public DeletePeakFile As Boolean = False
    End Class

    ''' <summary>
    ''' Ends a realtime peak file. Unless the file is being deleted, the header is refreshed from
    ''' the audio file on disk, the header is rewritten and the temp file is renamed. Instance state
    ''' is then reset and RealtimePeakFileClosed is raised.
    ''' </summary>
    Public Function CloseRealTimePeakFile(params As CloseRealTimePeakFileParams) As PeakFileErrorEnum
        If _RealtimeFileConnection Is Nothing Then Return PeakFileErrorEnum.Ok

        ' A Nothing argument behaves like the defaults: keep the file and clear the attribute.
        If params Is Nothing Then params = New CloseRealTimePeakFileParams()

        ' Discarding the file is reported as Cancelled.
        If params.DeletePeakFile Then
            _LastErrorCode = PeakFileErrorEnum.Cancelled
        Else
            _LastErrorCode = PeakFileErrorEnum.Ok
        End If

        With _RealtimeFileConnection
            'update the header with the audio file details
            If Not params.DeletePeakFile Then _
               .Header.UpdateFromAudioFile(.AudioFileName)
            ' This passes the inverse of DeletePeakFile, which selects either the keep-and-rename
            ' path or the delete path.
            CloseFileConnection(_RealtimeFileConnection, Not params.DeletePeakFile)

            ' The temporary attribute set by OpenPeakFileWrite is removed from the final file name
            ' after the rename.
            If params.ClearTemporaryAttribute Then
                'clear the TemporaryAttribute after close
                GeneralEx.ClearTemporaryFileAttribute(.PeakFileName)
            End If
            UpdateCurrentHeader(.Header)
        End With
        ' Clearing both fields lets the next CreateRealtimePeakFile start fresh, and later write
        ' calls return False.
        _RealtimeFileConnection = Nothing
        _RealTimeAudioCacheList = Nothing

        RaiseEvent RealtimePeakFileClosed(Me, New EventArgs)
        Scanning = False
        Return _LastErrorCode
    End Function
#End Region
    ''' <summary>
    ''' Refreshes an existing peak file's header in place with the audio file's current size and
    ''' modification time, leaving the peak data alone, so that the file passes the validity check
    ''' again.
    ''' </summary>
    Public Shared Function UpdatePeakFileHeader(ByVal audioFilename As String, _
       Optional ByVal peakFilename As String = "") As PeakFileErrorEnum
        If String.IsNullOrWhiteSpace(audioFilename) Then Return PeakFileErrorEnum.InvalidAudioFile


        If peakFilename = "" Then
            peakFilename = GetPeakFilename(audioFilename)
        End If

        If audioFilename = "" Then Return PeakFileErrorEnum.InvalidAudioFile
        If peakFilename = "" Then Return PeakFileErrorEnum.InvalidPeakFile

        Dim peakFileHeader As New PeakFileHeaderFileStruct
        peakFileHeader.Initialize()
        ' A file shorter than the packed header size (256 bytes) cannot hold a header and is
        ' rejected.
        If GetFileLength(peakFilename) < Marshal.SizeOf(peakFileHeader) Then
            Return PeakFileErrorEnum.InvalidPeakFile
        End If
        Dim peakFileResult As PeakFileErrorEnum
        Try
            ' The file is opened for both reading and writing so that the header can be read and
            ' overwritten through one stream.
            Using newStream = File.Open(peakFilename, FileMode.Open, FileAccess.ReadWrite)

                Dim content(255) As Byte
                newStream.Read(content, 0, content.Length)
                peakFileHeader = StructTools.RawDeserialize(Of PeakFileHeaderFileStruct)(content, 0)

                ' The header is rewritten only when the audio details were read successfully;
                ' otherwise the file is left unchanged and the error is returned.
                peakFileResult = peakFileHeader.UpdateFromAudioFile(audioFilename)
                If peakFileResult = PeakFileErrorEnum.Ok Then

                    ' The stream is moved back to the start so that the updated header overwrites
                    ' the old one and not the peak data.
                    newStream.Seek(0, SeekOrigin.Begin)
                    Dim content1() As Byte = StructTools.RawSerialize(peakFileHeader)

                    newStream.Write(content1, 0, content1.Length)

                End If
                newStream.Flush()
                newStream.Close()

            End Using


        Catch ex As Exception
            Return PeakFileErrorEnum.OpenDestFileFail
        End Try

        Return peakFileResult
    End Function
    Public Shared Function GetPeakFilename(ByVal audiofilename As String) As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' this function will give the theoretical location of the peakfile
        ' if a peak file is created
        ' So given  f:\audiotest\music\new\aaaa.mp3 , the peakfile will be
        ' f:\audiotest\music\new\Peakfiles\aaaa.ppk
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If String.IsNullOrWhiteSpace(audiofilename) Then Return ""
        ' Path.Combine places the Peakfiles subfolder inside the audio file's own folder.
        Return Path.Combine(Path.GetDirectoryName(audiofilename), _
                    "Peakfiles", _
                    Path.GetFileNameWithoutExtension(audiofilename) & ".ppk")


    End Function

    ''' <summary>
    ''' Reports whether a usable peak file exists for the audio file; a derived peak file name is
    ''' passed back through the ByRef argument.
    ''' </summary>
    Public Shared Function CheckPeakFileValid(ByVal audioFilename As String, _
        Optional ByRef peakFilename As String = "") As Boolean

        ''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Does the peak file exist
        ' is it valid,
        ' was it made after last modified
        ' is its audio length the seme as the audio file
        ' can you read correct file name, sample interval
        ' reported size
        ''''''''''''''''''''''''''''''''''''''''''''''''''
        If peakFilename = "" Then
            ' An empty result means no name could be derived, so there is nothing to check.
            peakFilename = GetPeakFilename(audioFilename)
            If peakFilename = "" Then Return False
        End If

        Dim fileconnection As New PeakFileConnectionClass(audioFilename, peakFilename)

        Return CheckPeakFileValidInternal(fileconnection)

    End Function

    ''' <summary>
    ''' A peak file is accepted when it exists and is not empty, has at least the current header
    ''' version, records the same audio size, and records a modification time close to the audio
    ''' file's.
    ''' </summary>
    Private Shared Function CheckPeakFileValidInternal(ByRef fileconnection As PeakFileConnectionClass) As Boolean

        If fileconnection Is Nothing Then Return False

        With fileconnection

            ' Or evaluates both sides, which is harmless here because both operands are simple
            ' comparisons.
            If .AudioFileName = "" Or .PeakFileName = "" Then Return False

            Dim audioLength As Int64 = GetFileLength(.AudioFileName)
            If audioLength <= 0 Then Return False
            ' UTC is used on both sides of the comparison, so local time-zone changes do not
            ' invalidate files.
            Dim modifiedDate As Date = File.GetLastWriteTimeUtc(.AudioFileName)

            If GetFileLength(.PeakFileName) <= 0 Then Return False

            ' Initialize gives a default header to fall back on if reading fails partway.
            Dim initheader As New PeakFileHeaderFileStruct
            initheader.Initialize()
            Dim header As PeakFileHeaderFileStruct = initheader

            Try
                ' FileShare.ReadWrite lets the check succeed while another process has the peak
                ' file open.
                Using newStream = File.Open(.PeakFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                    Dim content(255) As Byte
                    newStream.Read(content, 0, content.Length)
                    header = StructTools.RawDeserialize(Of PeakFileHeaderFileStruct)(content, 0)

                    newStream.Close()
                End Using

            Catch ex As Exception
                Return False
            End Try

            With header
                ' Files written with an older header version are treated as invalid, which forces
                ' a rescan.
                If .HeaderVersion < PEAKFILEHDR_VERSION Then Return False
                ' AudioFileSize is stored as an Integer, so the comparison is against the audio
                ' length read just above.
                If .AudioFileSize <> audioLength Then Return False
                Dim secDifference As Double

                Const THRESHOLD As Double = 5

                ' For example, a stored time 3 seconds off passes immediately; one 12 seconds off
                ' falls through to the second test.
                secDifference = Math.Abs((modifiedDate - .AudioLastModifiedUtc).TotalSeconds)
                ' The fallback compares the audio modification time with the header's
                ' LastUpdatedUtc, allowing up to MODIFIED_THRESHOLD_SECS.
                If secDifference > THRESHOLD Then
                    secDifference = Math.Abs((modifiedDate - .LastUpdatedUtc).TotalSeconds)
                    If secDifference > MODIFIED_THRESHOLD_SECS Then Return False
                End If

            End With

        End With
        Return True

    End Function

    ''' <summary>
    ''' With Pack:=1 and sequential layout, the fields add up to exactly 256 bytes, which matches
    ''' the 256-byte buffers used when reading headers back.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure PeakFileHeaderFileStruct
        Public HeaderVersion As Single
        ''' <summary>
        ''' Dates are stored as the 64-bit pattern of an OLE Automation date double, which gives a
        ''' fixed 8-byte field.
        ''' </summary>
        Private AudioLastModifiedUtcAsInt As Int64
        Public Property AudioLastModifiedUtc() As Date
            Get
                Return DateTime.FromOADate(BitConverter.Int64BitsToDouble(AudioLastModifiedUtcAsInt))
            End Get
            Set(value As Date)
                Dim dateDouble As Double = value.ToOADate()
                AudioLastModifiedUtcAsInt = BitConverter.DoubleToInt64Bits(dateDouble)
            End Set
        End Property

        ''' <summary>
        ''' This is an Int32, so UpdateFromAudioFile clamps longer file lengths before storing them.
        ''' </summary>
        Public AudioFileSize As Integer
        ''' <summary>
        ''' The sample and peak counts are Doubles on disk; UpdateCurrentHeader clamps the sample
        ''' count for the public structure.
        ''' </summary>
        Public AudioNumberSamples As Double
        Public AudioSampleRate As Integer
        Public AudioChannels As Short
        Public NumberPeakSamples As Double
        Public SamplingInterval As Integer
        Public MaxLeftLevel As Short
        Public MaxRightLevel As Short

        ''' <summary>
        ''' The spare bytes pad the header to 256; the array must be exactly 202 bytes long for
        ''' marshalling, which is why Initialize allocates it.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=202, arraysubtype:=UnmanagedType.U1)> _
        <VBFixedArray(201)> _
        Public Spare() As Byte

        ''' <summary>
        ''' LastUpdatedUtc is stored after the spare bytes, so it occupies the last 8 bytes of the
        ''' header.
        ''' </summary>
        Private LastUpdatedUtcAsInt As Int64
        Public Property LastUpdatedUtc() As Date
            Get
                Return DateTime.FromOADate(BitConverter.Int64BitsToDouble(LastUpdatedUtcAsInt))
            End Get
            Set(value As Date)
                Dim dateDouble As Double = value.ToOADate()
                LastUpdatedUtcAsInt = BitConverter.DoubleToInt64Bits(dateDouble)
            End Set
        End Property

        ''' <summary>
        ''' Must be called before serializing a new header, so that Spare is allocated and the
        ''' default interval and version are set.
        ''' </summary>
        Public Sub Initialize()
            Spare = New Byte(201) {}
            SamplingInterval = DEFSAMPLEINTERVAL
            HeaderVersion = PEAKFILEHDR_VERSION

        End Sub

        ''' <summary>
        ''' Refreshes the size, modification time and last-updated time from the audio file; it
        ''' returns InvalidAudioFile for an empty name, a missing or empty file, or an IO error.
        ''' </summary>
        Friend Function UpdateFromAudioFile(ByVal audioFilename As String) As PeakFileErrorEnum
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' update the peak file details from the audio file wrt
            ' AudioLastModifiedUtcAsInt and AudioFileSize
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If String.IsNullOrWhiteSpace(audioFilename) Then Return PeakFileErrorEnum.InvalidAudioFile

            Dim audioLength As Long = GetFileLength(audioFilename)

            If audioLength <= 0 Then Return PeakFileErrorEnum.InvalidAudioFile

            Try
                AudioLastModifiedUtc = System.IO.File.GetLastWriteTimeUtc(audioFilename)

                ' Lengths above the Int32 range are clamped so that the value fits the Integer
                ' field.
                AudioFileSize = ModGeneral.ToRange(audioLength, 0, Int32.MaxValue - 1)

                ' LastUpdatedUtc gives CheckPeakFileValidInternal its second, looser time to
                ' compare against.
                LastUpdatedUtc = Now.ToUniversalTime

            Catch ex As Exception
                'might have got a bad string or an IO exception from getwrite
                'ing the time
                Return PeakFileErrorEnum.InvalidAudioFile
            End Try

            Return PeakFileErrorEnum.Ok
        End Function
    End Structure

    ''' <summary>
    ''' Per-operation state for one audio and peak file pair, holding the header and open handles
    ''' until CloseFileConnection releases them.
    ''' </summary>
    Private Class PeakFileConnectionClass
        Public AudioFileName As String = ""
        Public PeakFileName As String = ""
        Public TempWriteFileName As String = ""
        ''' <summary>
        ''' This is set only while an audio file is being scanned; CloseFileConnection closes it and
        ''' clears it.
        ''' </summary>
        Public NCTFile As QuareRaAUDIOFILE2Lib.AudioFile2


        ''' <summary>
        ''' A value-type copy edited in place through With blocks; it is the header that gets
        ''' serialized at open and again at close.
        ''' </summary>
        Public Header As PeakFileHeaderFileStruct

        Public FileBinaryWriter As BinaryWriter
        Public FileBinaryReader As BinaryReader
        ''' <summary>
        ''' Records Write so that CloseFileConnection knows to rewrite the header.
        ''' </summary>
        Public PeakFileOpenMode As ScanFileModeEnum

        ''' <summary>
        ''' Returns 0 when no audio file is open.
        ''' </summary>
        Public Function GetSamplesPerSecond() As Integer
            If NCTFile Is Nothing Then Return Nothing
            Return CType(NCTFile.Frequency, Integer)
        End Function

        ''' <summary>
        ''' Returns Nothing when no audio file is open; otherwise the audio object's read result is
        ''' cast to an array of Shorts.
        ''' </summary>
        Public Function ReadSamples(ByVal numberSamples As Integer) As Short()
            If NCTFile Is Nothing Then Return Nothing


            Return CType(NCTFile.ReadFile(numberSamples), Short())
        End Function
        Public Enum ScanFileModeEnum
            Read
            Write
        End Enum
        ''' <summary>
        ''' Initialising the header here also sets SamplingInterval and HeaderVersion, which scans
        ''' use.
        ''' </summary>
        Private Sub New()
            ' make sure fields are not set to nothing
            Header.Initialize()
        End Sub
        ''' <summary>
        ''' Both names are stored as given; an empty audio name marks a connection that only reads a
        ''' peak file.
        ''' </summary>
        Public Sub New(ByVal audioFileName As String, ByVal peakFileName As String)
            Me.New()

            Me.AudioFileName = audioFileName
            Me.PeakFileName = peakFileName


        End Sub

    End Class



    ''' <summary>
    ''' Public view of the header; the sample count is an Integer here, unlike the Double in the
    ''' file format.
    ''' </summary>
    Public Structure PeakFileHeaderStructure
        Public HeaderVersion As Single
        Public AudioLastModifiedUtc As Date
        Public AudioFileSize As Integer
        Public AudioNumberSamples As Integer
        Public AudioSampleRate As Integer
        Public AudioChannels As Short
        Public NumberPeakSamples As Double '(Audiofile numbersample / samplinginterval ( default 500)
        Public SamplingInterval As Integer
        Public MaxLeftLevel As Short
        Public MaxRightLevel As Short
    End Structure


    ''' <summary>
    ''' Ok is 0 and every failure is negative, so the private helpers are checked with "&lt;&gt; 0".
    ''' </summary>
    Public Enum PeakFileErrorEnum
        Ok = 0
        InvalidAudioFile = -1
        InvalidPeakFile = -2
        OpenAudioFileFail = -5
        OpenDestFileFail = -10
        Cancelled = -255
    End Enum

#Region "REALTIME PEAKFILES"
    ''' <summary>
    ''' Interleaved PCM values received by WriteRealtimePeakFile that have not yet filled a whole
    ''' interval; it is created on the first write and cleared on close.
    ''' </summary>
    Private _RealTimeAudioCacheList As List(Of Int16)

#End Region

End Class
