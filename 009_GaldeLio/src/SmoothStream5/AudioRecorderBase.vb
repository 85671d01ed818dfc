' Wraps the recording of one audio file at a time in a status machine, leaving the device work to
' the Do...Work overrides of a derived engine. RecordFile checks the parameters and caps the
' length by a 32-bit byte limit and by free disk space. It sets up an optional temporary file and
' peak file, sets Status to Open, calls DoRecordFileWork and then moves to Recording,
' WaitingForLevel or Paused. The engine reports progress through UpdateAudioTimes, which raises
' position events and, at the maximum length, pauses and then saves or abandons as
' PreviewSaveRecording handlers decide. CloseAndSaveRecording copies any temporary file to the
' destination and AbandonRecording deletes it; both reset the shared fields and bump
' _OpenedFileCounter, which UpdateAudioTimes compares to notice that an event handler switched or
' closed the file.
Imports System.IO
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Multimedia5

Namespace SmoothStream5
''' <summary>
''' Each public transition method except AbandonRecording checks Status first, so a call in the
''' wrong state returns False or a return code without calling the engine.
''' </summary>
Public MustInherit Class AudioRecorderBase
    Public Class RecordFileParams
        ''' <summary>
        ''' Chooses the status RecordFile enters once DoRecordFileWork succeeds: Immediately gives
        ''' Recording, LevelTrigger gives WaitingForLevel and WaitForResume gives Paused.
        ''' </summary>
        Public Enum StartModeEnum
            Immediately = 0
            LevelTrigger = 16
            WaitForResume = 32
        End Enum
        Public Filename As String
        Public DestinationFormat As AudioFormat
        ''' <summary>
        ''' The caller's upper bound only; RecordFile may shorten it to fit a 32-bit byte count or
        ''' the free disk space, and the shortened value is what the recorder's MaximumLength then
        ''' holds.
        ''' </summary>
        Public MaximumLength As TimeSpan = TimeSpan.FromHours(10)
        ''' <summary>
        ''' When Nothing or empty, audio goes straight into Filename; otherwise a file with
        ''' Filename's extension is made in this folder and copied to Filename on a successful
        ''' close.
        ''' </summary>
        Public RecordingTemporaryPath As String
        Public StartMode As StartModeEnum = StartModeEnum.Immediately
        ''' <summary>
        ''' -1 is the value used when no level trigger applies; RecordFile copies this field into
        ''' LevelTriggerPercent only for the two start modes other than Immediately.
        ''' </summary>
        Public LevelTriggerPercent As Single = -1.0F
        Public WritePeakFile As Boolean = False
    End Class
    ''' <summary>
    ''' RecordFile itself returns Ok, AlreadyInUse, NoParams, NoFilename, NoAudioFormat,
    ''' InvalidTemporaryPath, OutOfDiskSpace and InvalidDestinationFormat; any other value reaches
    ''' the caller from DoRecordFileWork.
    ''' </summary>
    Public Enum RecordFileReturnEnum
        Ok
        AlreadyInUse
        NoParams
        NoFilename
        NoAudioFormat
        InvalidTemporaryPath
        OutOfDiskSpace
        InvalidDestinationFormat
        InvalidDeviceNumber
        InvalidDeviceFormat
        FailedToOpenDevice
        FailedToOpenFile
    End Enum
    Protected ReadOnly _MetricsWatcher As New ObjectWatcher(Me)
    Friend ReadOnly _DebugWriter As New SSDebugWriter(Me, 0)
    Public MustOverride ReadOnly Property EngineType As EngineTypeEnum
    Public Enum EngineTypeEnum
        PsqAudioRecorder
    End Enum
    ''' <summary>
    ''' Called by RecordFile after checks pass, with Status already Open and the file names,
    ''' MaximumLength and peak file set; any result other than Ok makes RecordFile abandon the
    ''' recording and return that same result.
    ''' </summary>
    Protected MustOverride Function DoRecordFileWork(ByVal [params] As RecordFileParams) As RecordFileReturnEnum
    Public Function RecordFile([params] As RecordFileParams) As RecordFileReturnEnum
        _DebugWriter.EnterMethod2()

        If [params] Is Nothing Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "No params")
            Return RecordFileReturnEnum.NoParams
        End If

        ' Only a Closed recorder takes a new file; Closing counts as in use too.
        If Status <> StatusEnum.Closed Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "AlreadyInUse")
            Return RecordFileReturnEnum.AlreadyInUse
        End If

        ' OK, we've been asked to do some work

        Dim sMetricsKeys As New Dictionary(Of String, String)
        Dim delMetricsValues As New Dictionary(Of String, Double)

        ' fill these dictionaries in the appropriate scope
        Do
            With [params]
                ' The format must be tested before the metrics fill below, which calls a method on
                ' it.
                If .DestinationFormat Is Nothing Then
                    _DebugWriter.ExitMethod2(DebugMode.Normal, "no audio format")
                    Return RecordFileReturnEnum.NoAudioFormat
                End If

                .DestinationFormat.FillMetricsDictionaries(sMetricsKeys, delMetricsValues)

                sMetricsKeys.Add("startMode", .StartMode.ToString)

                delMetricsValues.Add("levelTriggerPercent", .LevelTriggerPercent)
                ' In Visual Basic CSng(True) is -1 and CSng(False) is 0, so this metric reads -1
                ' when a peak file is asked for.
                delMetricsValues.Add("writePeakFile", CSng(.WritePeakFile))
                delMetricsValues.Add("requestedMaximumLength", .MaximumLength.TotalMilliseconds)

                ' Only a non-empty temporary path is created or checked; this runs before the
                ' filename test, so the folder can be created even when the call then fails with
                ' NoFilename.
                If Not String.IsNullOrEmpty(.RecordingTemporaryPath) AndAlso Not SharedMethods.CreateDirectory(.RecordingTemporaryPath, SilentMode) Then
                    _DebugWriter.ExitMethod2(DebugMode.Normal, "can't access temporary path")
                    Return RecordFileReturnEnum.InvalidTemporaryPath
                End If

                ' A name of only spaces counts as missing.
                If String.IsNullOrWhiteSpace(.Filename) Then
                    _DebugWriter.ExitMethod2(DebugMode.Normal, "no filename")
                    Return RecordFileReturnEnum.NoFilename
                End If

                With .DestinationFormat
                    ' Rejects None and any value ordered below it.
                    If .FormatType <= AudioFormat.FormatTypeEnum.None Then
                        _DebugWriter.ExitMethod2(DebugMode.Normal, $"invalid FormatType {.FormatType.ToString}")
                        Return RecordFileReturnEnum.InvalidDestinationFormat
                    End If

                    ' Sample rate and channel count are judged by the shared Multimedia5 helpers;
                    ' every format failure returns the same InvalidDestinationFormat, with the
                    ' detail only in the debug log.
                    If Not Multimedia5Shared.CheckSampleRate(.SampleRate) Then
                        _DebugWriter.ExitMethod2(DebugMode.Normal, $"invalid sampleRate {.SampleRate.ToString}")
                        Return RecordFileReturnEnum.InvalidDestinationFormat
                    End If

                    If Not Multimedia5Shared.CheckNumberChannels(.Channels) Then
                        _DebugWriter.ExitMethod2(DebugMode.Normal, $"invalid numberChannels {.Channels.ToString}")
                        Return RecordFileReturnEnum.InvalidDestinationFormat
                    End If
                End With

            End With

            Exit Do
        Loop

        ' variables for requested maximum length
        Dim actualMaximumLength As TimeSpan ' calculated below based on free disk space

        ' Second run-once block: from here recorder fields are overwritten for the new file, and
        ' an OutOfDiskSpace return below leaves these new names in place with Status still Closed.
        Do
            ' Example: at 1,073,741,825 (above 2^30) the counter is reset to 0 and then becomes 1.
            If _OpenedFileCounter > 2 ^ 30 Then _OpenedFileCounter = 0
            _OpenedFileCounter += 1    ' Should range from 1 to up to Int32.MaxValue / 2 and back to 1 to continuously increase with overflows
            ' Begun marks when the file was opened; Started stays Date.MinValue until audio really
            ' starts, set after DoRecordFileWork for Immediately or by the first ResumeRecording
            ' otherwise.
            RecordingBegunUtc = Date.UtcNow
            RecordingStartedUtc = Date.MinValue
            DestinationFilename = [params].Filename
            ' In Visual Basic Nothing compares equal to "", so this is False for both Nothing and
            ' the empty string.
            If [params].RecordingTemporaryPath > "" Then
                _RecordingFilename = GetTempFilename([params].RecordingTemporaryPath, IO.Path.GetExtension([params].Filename))
            Else    ' No temporary path means the audio is recorded straight into the destination file
                _RecordingFilename = [params].Filename
            End If

            ' get the maximum length and
            '   check it's allowable
            actualMaximumLength = [params].MaximumLength
            With [params].DestinationFormat
                ' Example: 10 hours at 192,000 bytes per second is 36,000 × 192,000 =
                ' 6,912,000,000 bytes, well past the cap below.
                Dim maxBytes = CLng(actualMaximumLength.TotalSeconds * .BytesPerSecond)

                ' first check the number of bytes fits into a signed 32bit integer
                ' (PSQ doesn't like working with maximum integers so work with a slightly smaller number:
                '   2GB less 10MB to allow for a WAV header etc)
                Const max As Long = Int32.MaxValue - 10 * 1024 * 1024
                ' The cap is 2,147,483,647 − 10,485,760 = 2,136,997,887 bytes; at 192,000 bytes
                ' per second that gives about 11,130.2 seconds, roughly 3 hours 5 minutes.
                If maxBytes >= max Then
                    actualMaximumLength = TimeSpan.FromSeconds(max / .BytesPerSecond)
                End If
            End With

            ' Space is checked on the folder of the file being written, which is the temporary
            ' folder when one is given, not the destination.
            Dim queryRecordDirectory = Path.GetDirectoryName(_RecordingFilename)
            Dim driveSpaceResult = GeneralEx.GetDriveSpace(queryRecordDirectory)
            ' When no drive information comes back, the disk test and disk metrics are skipped and
            ' only the byte cap limits the length.
            If driveSpaceResult IsNot Nothing Then
                ' check the drive we're writing to has enough space
                delMetricsValues.Add("freeDiskSpace", driveSpaceResult.FreeSpace)
                delMetricsValues.Add("usedDiskSpace", driveSpaceResult.GetUsedSpace)
                delMetricsValues.Add("totalDiskSpace", driveSpaceResult.TotalSpace)
                ' 100 MB (104,857,600 bytes) is held back. Example: 200 MB free leaves 104,857,600
                ' bytes, / 192,000 = 546.1, which CLng rounds to 546 seconds; at or under about
                ' 100 MB free the result is 0 or less.
                Dim availableMaxSeconds = CLng(Decimal.Divide(driveSpaceResult.FreeSpace - 100 * 1024 * 1024, [params].DestinationFormat.BytesPerSecond))

                ' reject if there isn't enough free space to do even a couple of seconds of recording
                If availableMaxSeconds <= 0 Then
                    ___BRDebug.ReportError(
                        $"starting to record into the file '{_RecordingFilename}",
                        $"there is only {driveSpaceResult.FreeSpace.ToString("N0")} bytes left free",
                        SilentMode)
                    _DebugWriter.ExitMethod2(DebugMode.Normal, "not enough disk space")
                    Return RecordFileReturnEnum.OutOfDiskSpace
                End If

                ' if there is enough, adjust the maximum length if it exceeds the available capacity
                If availableMaxSeconds < actualMaximumLength.TotalSeconds Then
                    actualMaximumLength = TimeSpan.FromSeconds(availableMaxSeconds)
                End If
            End If

            delMetricsValues.Add("actualMaximumLength", actualMaximumLength.TotalMilliseconds)
            ' This is the limit UpdateAudioTimes compares RecordedTime against to pause and save
            ' on its own.
            MaximumLength = actualMaximumLength
            RecordedTime = TimeSpan.Zero
            RemainingTime = actualMaximumLength
            If [params].WritePeakFile Then
                Dim peBar = New PeakFile
                Dim peakFilename = ""
                ' With a temporary path the peak file name is derived from the temporary recording
                ' file; otherwise an empty name is passed alongside the destination filename.
                If [params].RecordingTemporaryPath > "" Then
                    peakFilename = PeakFile.GetPeakFilename(_RecordingFilename)
                End If
                ' The PeakFile is kept and WritePeakFile set only when creation returns 0; on any
                ' other result recording goes on without one.
                If peBar.CreateRealtimePeakFile(_DestinationFilename, [params].DestinationFormat, , peakFilename) = 0 Then
                    Me.PeakFile = peBar
                    WritePeakFile = True
                End If
                peBar = Nothing
            Else
                Me.PeakFile = Nothing
                WritePeakFile = False
            End If

            ' Both LevelTrigger and WaitForResume copy the requested percent; only Immediately
            ' forces -1.
            If [params].StartMode = RecordFileParams.StartModeEnum.Immediately Then
                LevelTriggerPercent = -1.0F
            Else
                LevelTriggerPercent = [params].LevelTriggerPercent
            End If

            ' One RecordFile metrics event carries the format, start mode, requested and actual
            ' lengths and, when known, the disk figures.
            _MetricsWatcher.TrackEvent("RecordFile", sMetricsKeys, delMetricsValues)

            Exit Do
        Loop

        ' Open is set before the engine is called, so DoRecordFileWork and StatusChanged handlers
        ' see the file as open but not yet recording.
        Status = StatusEnum.Open

        Dim WorkDoneResult As RecordFileReturnEnum = DoRecordFileWork([params])

        If WorkDoneResult = RecordFileReturnEnum.Ok Then
            ' Only Immediately stamps RecordingStartedUtc here; the other modes leave it at
            ' Date.MinValue for ResumeRecording to fill in.
            Select Case [params].StartMode
                Case RecordFileParams.StartModeEnum.Immediately
                    RecordingStartedUtc = Date.UtcNow
                    Status = StatusEnum.Recording
                Case RecordFileParams.StartModeEnum.LevelTrigger
                    Status = StatusEnum.WaitingForLevel
                Case RecordFileParams.StartModeEnum.WaitForResume
                    Status = StatusEnum.Paused
            End Select
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Success")
            Return RecordFileReturnEnum.Ok
        Else
            ' Abandoning deletes _RecordingFilename, which is the destination file itself when no
            ' temporary path was given, closes any peak file and returns Status to Closed.
            AbandonRecording()
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Failed")
            Return WorkDoneResult
        End If

    End Function
    ''' <summary>
    ''' Called by ResumeRecording from Paused or WaitingForLevel; True moves Status to Recording and
    ''' False leaves Status as it was.
    ''' </summary>
    Protected MustOverride Function DoResumeRecordingWork() As Boolean
    ''' <summary>
    ''' Changes Status only: no Do...Work override is called, so the engine sees the switch only
    ''' through Status and the StatusChanged event. Paused is the one status it switches from;
    ''' WaitingForLevel and Recording return True unchanged.
    ''' </summary>
    Public Function WaitForLevel() As Boolean
        _DebugWriter.EnterMethod2()
        _MetricsWatcher.TrackEvent("WaitForLevel")

        Select Case _Status
            Case StatusEnum.WaitingForLevel
                _DebugWriter.ExitMethod2(DebugMode.Normal, "Already waiting for level")
                Return True
            Case StatusEnum.Recording
                _DebugWriter.ExitMethod2(DebugMode.Normal, "Already recording")
                Return True
            Case StatusEnum.Paused
                ' can do this
            Case Else
                _DebugWriter.ExitMethod2(DebugMode.Normal, "Cannot switch to Waiting For Level from " & _Status.ToString)
                Return False
        End Select

        ' OK switch modes
        Status = StatusEnum.WaitingForLevel
        _DebugWriter.ExitMethod2(DebugMode.Normal, "Success")
        Return True
    End Function
    Public Function ResumeRecording() As Boolean
        _DebugWriter.EnterMethod2()
        _MetricsWatcher.TrackEvent("ResumeRecording")

        ' Recording returns True without calling the engine again.
        If _Status = StatusEnum.Recording Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Already recording")
            Return True
        End If

        If _Status <> StatusEnum.Paused And _Status <> StatusEnum.WaitingForLevel Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Not paused/waiting For level")
            Return False
        End If

        If DoResumeRecordingWork() Then
            Status = StatusEnum.Recording

            ' Only the first resume of a file sets the start time, so later pause and resume
            ' cycles keep the first value.
            If RecordingStartedUtc = Date.MinValue Then RecordingStartedUtc = Date.UtcNow

            _DebugWriter.ExitMethod2(DebugMode.Normal, "Success")
            Return True
        End If

        _DebugWriter.ExitMethod2(DebugMode.Normal, "Failed")
        Return False
    End Function
    Protected MustOverride Function DoPauseRecordingWork() As Boolean
    ''' <summary>
    ''' Only Recording can be paused; WaitingForLevel, Open and the other statuses return False.
    ''' </summary>
    Public Function PauseRecording() As Boolean
        _DebugWriter.EnterMethod2()
        _MetricsWatcher.TrackEvent("PauseRecording")

        If _Status = StatusEnum.Paused Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Already paused")
            Return True
        End If

        If _Status <> StatusEnum.Recording Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Not recording")
            Return False
        End If

        If DoPauseRecordingWork() Then
            Status = StatusEnum.Paused
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Success")
            Return True
        End If

        _DebugWriter.ExitMethod2(DebugMode.Normal, "Failed")
        Return False
    End Function
    ''' <summary>
    ''' writeLastAudio is True only when Status was Recording at the moment CloseAndSaveRecording
    ''' was called.
    ''' </summary>
    Protected MustOverride Function DoCloseAndSaveRecordingWork(ByVal writeLastAudio As Boolean) As Boolean
    Public Event RecordingSaved(sender As AudioRecorderBase, e As RecordingSavedEventArgs)

    ''' <summary>
    ''' Returns the engine's save result; True is also returned with no work when already Closed or
    ''' Closing. The order is engine save, peak file close, temporary copy, header and attribute
    ''' updates, RecordingSaved, then the field reset.
    ''' </summary>
    Public Function CloseAndSaveRecording(ByVal [params] As CloseRecordingParams) As Boolean
        _DebugWriter.EnterMethod2()

        ' A Nothing argument gives defaults, so ClearTemporaryAttributes is True; UpdateAudioTimes
        ' relies on this when it calls with Nothing.
        If [params] Is Nothing Then [params] = New CloseRecordingParams

        _MetricsWatcher.TrackEvent("CloseAndSaveRecording")

        If Status = StatusEnum.Closed Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Already closed")
            Return True
        End If

        ' Stops re-entry, for example from an event handler raised while this method is still
        ' running.
        If _Status = StatusEnum.Closing Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Already closing")
            Return True
        End If

        ' note this value - we only write the last bit of audio if we are actually recording,
        '   otherwise we don't write the last audio to prevent a potential blank file
        Dim writeLastAudio = (_Status = StatusEnum.Recording)

        ' Set before the engine work so re-entrant calls stop at the check above and
        ' UpdateAudioTimes raises no position events.
        Status = StatusEnum.Closing

        ' Taken before the fields are cleared; its Filename is the destination name, not the
        ' temporary one.
        Dim recInfo = GetRecordingInformation()

        Dim RecordOK = DoCloseAndSaveRecordingWork(writeLastAudio)

        If _PeakFile IsNot Nothing Then
            Dim z As New PeakFile.CloseRealTimePeakFileParams
            ' The peak file is deleted only when the engine failed to save the audio.
            If Not RecordOK Then z.DeletePeakFile = True

            z.ClearTemporaryAttribute = [params].ClearTemporaryAttributes

            _PeakFile.CloseRealTimePeakFile(z)
        End If

        If RecordOK Then
            ' The names differ only when a temporary path was used.
            If _RecordingFilename <> _DestinationFilename Then
                Try
                    ' File.Copy without overwrite throws if the destination exists; that error is
                    ' reported and the temporary file stays, but RecordOK remains True and
                    ' RecordingSaved is still raised.
                    File.Copy(_RecordingFilename, _DestinationFilename)
                    Try
                        ' A failed delete of the temporary file is ignored, leaving it on disk.
                        GeneralEx.DFSDelete(_RecordingFilename)
                    Catch ex As Exception
                        ' do nothing - we tried to clean up the temporary file
                    End Try

                Catch ex As Exception
                    ___BRDebug.ReportError($"moving the temporary file '{_RecordingFilename}' to '{_DestinationFilename}'", ex, False)
                End Try
            End If

            If _PeakFile IsNot Nothing Then
                ' Rewrites the header of the peak file that belongs to the destination file after
                ' the audio is in place.
                PeakFile.UpdatePeakFileHeader(recInfo.Filename, "")
            End If

            ' Attributes are cleared on the destination file and, when one was written, on its
            ' peak file.
            If [params].ClearTemporaryAttributes Then
                GeneralEx.ClearTemporaryFileAttribute(recInfo.Filename)
                If _PeakFile IsNot Nothing Then
                    GeneralEx.ClearTemporaryFileAttribute(PeakFile.GetPeakFilename(recInfo.Filename))
                End If
            End If

            ' Raised while Status is still Closing and before the fields reset, so a handler that
            ' calls RecordFile gets AlreadyInUse.
            RaiseEvent RecordingSaved(Me, New RecordingSavedEventArgs(recInfo))
        End If

        ' Goes through the Levels setter, so LevelsChanged fires only when the last levels differ
        ' from the default value.
        Levels = Nothing    ' create a new, empty structure

        ' The bump makes any UpdateAudioTimes call already in progress for the old file see a
        ' changed counter and stop.
        If _OpenedFileCounter > 2 ^ 30 Then _OpenedFileCounter = 0
        _OpenedFileCounter += 1    ' Should range from 1 to up to Int32.MaxValue / 2 and back to 1 to continuously increase with overflows
        RecordingBegunUtc = Date.MinValue
        RecordingStartedUtc = Date.MinValue
        _RecordingFilename = ""
        DestinationFilename = ""

        MaximumLength = TimeSpan.Zero
        RecordedTime = TimeSpan.Zero
        RemainingTime = TimeSpan.Zero
        Me.PeakFile = Nothing
        WritePeakFile = False

        ' Status is still Closing, so no position event fires; with MaximumLength zero this sets
        ' PercentRecorded and RemainingTime to 0.
        Me.UpdateAudioTimes(TimeSpan.Zero, False)

        ' Closed is set last so a StatusChanged handler sees the fields already cleared.
        Status = StatusEnum.Closed
        If RecordOK Then
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Success")
            Return True
        Else
            _DebugWriter.ExitMethod2(DebugMode.Normal, "Failed")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Called before the recording file is deleted.
    ''' </summary>
    Protected MustOverride Sub DoAbandonRecordingWork()
    Public MustOverride Function GetExactCurrentPosition() As TimeSpan
    ''' <summary>
    ''' Always returns True and works from any status. Unlike CloseAndSaveRecording it leaves
    ''' MaximumLength and Levels as they were and makes no UpdateAudioTimes call.
    ''' </summary>
    Public Function AbandonRecording() As Boolean
        _DebugWriter.EnterMethod2()

        DoAbandonRecordingWork()

        ' Deletion errors are logged through the debug writer and do not stop the reset.
        If _RecordingFilename > "" Then
            Try
                _DebugWriter.Append($"Deleting {_RecordingFilename}")
                GeneralEx.DFSDelete(_RecordingFilename)
            Catch ex As Exception
                _DebugWriter.ReportError($"removing the recording file '{_RecordingFilename}'", ex, SilentMode)
            End Try
        End If

        If _PeakFile IsNot Nothing Then
            _DebugWriter.Append("Close and delete Peakfile")
            ' The True argument is the close that the log line above calls close-and-delete.
            _PeakFile.CloseRealTimePeakFile(New PeakFile.CloseRealTimePeakFileParams(True))
            Me.PeakFile = Nothing
        End If

        _DebugWriter.Append("Clearing variables")

        RecordedTime = TimeSpan.Zero
        RemainingTime = TimeSpan.Zero
        RecordingBegunUtc = Date.MinValue
        RecordingStartedUtc = Date.MinValue
        _RecordingFilename = ""
        DestinationFilename = ""
        WritePeakFile = False

        Status = StatusEnum.Closed

        ' Bumped after Closed is set, so UpdateAudioTimes callers that triggered this abandon stop
        ' on the counter change.
        If _OpenedFileCounter > 2 ^ 30 Then _OpenedFileCounter = 0
        _OpenedFileCounter += 1    ' Should range from 1 to up to Int32.MaxValue / 2 and back to 1 to continuously increase with overflows

        _DebugWriter.ExitMethod2(DebugMode.Normal, "")

        Return True
    End Function
    ''' <summary>
    ''' Only Closed, Closing, Open, Paused, WaitingForLevel and Recording are assigned in this
    ''' class.
    ''' </summary>
    Public Enum StatusEnum As Integer
        Closed = 0
        Closing = 1
        Open = &H10
        PauseInitiated = &H14
        Paused = &H15   ' 21
        WaitingForLevel = &H16
        RecordInitiated = 4095
        Recording = 4096
        Problem = &HFFFF
    End Enum

    Public Event StatusChanged(sender As AudioRecorderBase, newStatus As StatusEnum, previousStatus As StatusEnum)
    Protected _Status As StatusEnum
    ''' <summary>
    ''' StatusChanged fires only on a real change, with the new status before the previous one;
    ''' writing _Status directly skips the event.
    ''' </summary>
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Protected Set(value As StatusEnum)
            If Not _Status.Equals(value) Then
                Dim previousStatus = _Status
                _Status = value
                RaiseEvent StatusChanged(Me, value, previousStatus)
            End If
        End Set
    End Property
    Private _RecorderReference As Integer
    ''' <summary>
    ''' A new value is also passed to the debug writer with SetReference.
    ''' </summary>
    Public Property RecorderReference As Integer
        Get
            Return _RecorderReference
        End Get
        Set(value As Integer)
            If Not _RecorderReference.Equals(value) Then
                _RecorderReference = value
                _DebugWriter.SetReference(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Bumped by RecordFile, CloseAndSaveRecording and AbandonRecording, each time wrapping from
    ''' above 2^30 back to 1.
    ''' </summary>
    Protected _OpenedFileCounter As Integer ' increments every time new file is opened - done to overcome problems with event timing and the status of the audioengine to prevent unnecessary event processing

    Private _DestinationFilename As String
    Public Property DestinationFilename As String
        Get
            Return _DestinationFilename
        End Get
        Protected Set(value As String)
            If _DestinationFilename Is Nothing OrElse Not _DestinationFilename.Equals(value) Then
                _DestinationFilename = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The path really being written: the temporary file or, with no temporary path, the same as
    ''' DestinationFilename; empty when closed.
    ''' </summary>
    Protected _RecordingFilename As String

    Private _RecordingBegunUtc As Date
    Public Property RecordingBegunUtc As Date
        Get
            Return _RecordingBegunUtc
        End Get
        Protected Set(value As Date)
            If Not _RecordingBegunUtc.Equals(value) Then
                _RecordingBegunUtc = value
            End If
        End Set
    End Property
    Private _RecordingStartedUtc As Date
    Public Property RecordingStartedUtc As Date
        Get
            Return _RecordingStartedUtc
        End Get
        Protected Set(value As Date)
            If Not _RecordingStartedUtc.Equals(value) Then
                _RecordingStartedUtc = value
            End If
        End Set
    End Property

    Private _MaximumLength As TimeSpan    ' the actual maximum length we could record to based on free disk space
    Public Property MaximumLength As TimeSpan
        Get
            Return _MaximumLength
        End Get
        Set(value As TimeSpan)
            If Not _MaximumLength.Equals(value) Then
                _MaximumLength = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Left at -1 whenever the start mode is Immediately.
    ''' </summary>
    Protected _LevelTriggerPercent As Single = -1
    Public Property LevelTriggerPercent As Single
        Get
            Return _LevelTriggerPercent
        End Get
        Private Set(value As Single)
            If Not _LevelTriggerPercent.Equals(value) Then
                _LevelTriggerPercent = value
            End If
        End Set
    End Property
    Protected _WritePeakFile As Boolean
    Public Property WritePeakFile As Boolean
        Get
            Return _WritePeakFile
        End Get
        Private Set(value As Boolean)
            If Not _WritePeakFile.Equals(value) Then
                _WritePeakFile = value
            End If
        End Set
    End Property
    Protected _PeakFile As PeakFile
    Public Property PeakFile As PeakFile
        Get
            Return _PeakFile
        End Get
        Private Set(value As PeakFile)
            If _PeakFile Is Nothing OrElse Not _PeakFile.Equals(value) Then
                _PeakFile = value
            End If
        End Set
    End Property
    Protected _SilentMode As Boolean
    Public Property SilentMode As Boolean
        Get
            Return _SilentMode
        End Get
        Set(value As Boolean)
            If Not _SilentMode.Equals(value) Then
                _SilentMode = value
            End If
        End Set
    End Property
    Private _DeviceNumber As Short
    Public Property DeviceNumber As Short
        Get
            Return _DeviceNumber
        End Get
        Set(value As Short)
            If Not _DeviceNumber.Equals(value) Then
                _DeviceNumber = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read from SmoothStreamSettings.Current once, when the object is built.
    ''' </summary>
    Private _DeviceSampleRate As AudioFormat.SampleRateEnum = SmoothStreamSettings.Current.SampleRate
    Public Property DeviceSampleRate As AudioFormat.SampleRateEnum
        Get
            Return _DeviceSampleRate
        End Get
        Set(value As AudioFormat.SampleRateEnum)
            If Not _DeviceSampleRate.Equals(value) Then
                _DeviceSampleRate = value
            End If
        End Set
    End Property
    Private _DeviceNumberChannels As AudioFormat.ChannelsEnum = SmoothStreamSettings.Current.Channels
    Public Property DeviceNumberChannels As AudioFormat.ChannelsEnum
        Get
            Return _DeviceNumberChannels
        End Get
        Set(value As AudioFormat.ChannelsEnum)
            If Not _DeviceNumberChannels.Equals(value) Then
                _DeviceNumberChannels = value
            End If
        End Set
    End Property
    Private _BufferLength As TimeSpan = TimeSpan.FromMilliseconds(100)
    Public Property BufferLength As TimeSpan
        Get
            Return _BufferLength
        End Get
        Set(value As TimeSpan)
            If Not _BufferLength.Equals(value) Then
                _BufferLength = value
            End If
        End Set
    End Property
    Public Event PositionChangedEvent(ByVal sender As AudioRecorderBase, ByVal e As PositionChangedEventArgs)
    Public Event RecorderError(ByVal sender As AudioRecorderBase, ByVal e As RecorderErrorEventArgs)

    ''' <summary>
    ''' Reports the number of samples that have been recorded
    ''' (to the audio device for engines that feed directly from
    '''  an audio capture device)
    ''' </summary>
    Private _SamplesRecorded As Long
    Public Property SamplesRecorded As Long
        Get
            Return _SamplesRecorded
        End Get
        Protected Set(value As Long)
            If Not _SamplesRecorded.Equals(value) Then
                _SamplesRecorded = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at -1 second so the first update, even at zero recorded time, differs from it and
    ''' raises a position event.
    ''' </summary>
    Private _LastRecordedTime As TimeSpan = TimeSpan.FromSeconds(-1)
    Protected _RecordedTime As TimeSpan
    Public Property RecordedTime As TimeSpan
        Get
            Return _RecordedTime
        End Get
        Protected Set(value As TimeSpan)
            If Not _RecordedTime.Equals(value) Then
                _RecordedTime = value
            End If
        End Set
    End Property

    Private _RemainingTime As TimeSpan
    Public Property RemainingTime As TimeSpan
        Get
            Return _RemainingTime
        End Get
        Protected Set(value As TimeSpan)
            If Not _RemainingTime.Equals(value) Then
                _RemainingTime = value
            End If
        End Set
    End Property
    Private _PercentRecorded As Double
    Public Property PercentRecorded As Double
        Get
            Return _PercentRecorded
        End Get
        Private Set(value As Double)
            If Not _PercentRecorded.Equals(value) Then
                _PercentRecorded = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' With EmitDefaultValue False, members holding zero are left out when serialized.
    ''' </summary>
    <DataContract>
    Public Class PositionChangedEventArgs
        Inherits EventArgs

        <DataMember([EmitDefaultValue]:=False)>
        Public Property RecordedTimeActual As TimeSpan
        <DataMember([EmitDefaultValue]:=False)>
        Public Property RemainingTimeActual As TimeSpan
        <DataMember([EmitDefaultValue]:=False)>
        Public Property OverallPercentRecordedActual As Double

        Public Sub New()
        End Sub
        Public Sub New(recorded As TimeSpan, remaining As TimeSpan, overallPercent As Double)
            Me.RecordedTimeActual = recorded
            RemainingTimeActual = remaining
            OverallPercentRecordedActual = overallPercent
        End Sub

    End Class
    Public NotInheritable Class RecorderErrorEventArgs
        Inherits EventArgs
        Public ErrorCode As Integer
        Public Description As String
        Public Sub New(ErrorCode As Integer, Description As String)
            Me.ErrorCode = ErrorCode
            Me.Description = Description
        End Sub
    End Class
    ''' <summary>
    ''' A Visual Basic event can be raised only inside its declaring class, so derived engines use
    ''' this to raise RecorderError.
    ''' </summary>
    Protected Sub TriggerRecorderErrorEvent(sender As AudioRecorderBase, e As RecorderErrorEventArgs)
        RaiseEvent RecorderError(sender, e)
    End Sub
    ''' <summary>
    ''' Snapshot of one file, built by GetRecordingInformation for the save and preview events.
    ''' </summary>
    Public Structure RecordingInformation
        Public RecordedTime As TimeSpan
        Public Filename As String
        Public RecordingBegunUtc As Date
        Public RecordingStartedUtc As Date
    End Structure
    Private Function GetRecordingInformation() As RecordingInformation
        ' Filename takes the destination name, so handlers never see the temporary file path.
        GetRecordingInformation = New RecordingInformation With {.RecordedTime = Me.RecordedTime, .Filename = Me.DestinationFilename, .RecordingBegunUtc = Me.RecordingBegunUtc, .RecordingStartedUtc = Me.RecordingStartedUtc}
    End Function
    ''' <summary>
    ''' The private parameterless constructor forces callers to give both the cancel flag and the
    ''' information.
    ''' </summary>
    Public Class PreviewSaveRecordingEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Public Info As RecordingInformation
        Private Sub New()
            MyBase.new()
        End Sub

        Public Sub New(cancel As Boolean, info As RecordingInformation)
            MyBase.New(cancel)
            Me.Info = info
        End Sub
    End Class
    ''' <summary>
    ''' The Friend constructor lets only code in this assembly create it, here only on a successful
    ''' save.
    ''' </summary>
    Public Class RecordingSavedEventArgs
        Public Info As RecordingInformation
        Private Sub New()
            MyBase.new()
        End Sub

        Friend Sub New(info As RecordingInformation)
            Me.Info = info
        End Sub
    End Class
    ''' <summary>
    ''' Raised by UpdateAudioTimes when the maximum length is reached; setting Cancel abandons the
    ''' file instead of saving it.
    ''' </summary>
    Public Event PreviewSaveRecording(ByVal sender As AudioRecorderBase, ByVal e As PreviewSaveRecordingEventArgs)
    Public Class CloseRecordingParams
        Public ClearTemporaryAttributes As Boolean = True
    End Class
    ''' <summary>
    ''' Called by the engine with the recorded time and by CloseAndSaveRecording with zero.
    ''' fileCounter is taken at entry so a handler that closes or starts a file can be spotted after
    ''' each event.
    ''' </summary>
    Protected Sub UpdateAudioTimes(ByVal recordedTs As TimeSpan, ByVal fromTimer As Boolean)
        Dim fileCounter As Integer = Me._OpenedFileCounter
        Dim recorded As TimeSpan = recordedTs

        RecordedTime = recorded

        ' Example: maximum 600 seconds and 150 recorded gives 100 × 150 / 600 = 25 percent and 450
        ' seconds left.
        If _MaximumLength > TimeSpan.Zero Then
            PercentRecorded = ToRange(100 * (recorded.TotalSeconds / _MaximumLength.TotalSeconds), 0, 100)
            RemainingTime = Max(_MaximumLength - recorded, TimeSpan.Zero)
        Else
            PercentRecorded = 0
            RemainingTime = TimeSpan.Zero
        End If

        ' Position events are skipped while Closing and when the time equals the last one
        ' reported.
        If _Status <> StatusEnum.Closing And _RecordedTime <> _LastRecordedTime Then
            _DebugWriter.Append(DebugMode.Maximum, "RaiseEvent AudioPositionChanged")

            RaiseEvent PositionChangedEvent(Me, New PositionChangedEventArgs(_RecordedTime, _RemainingTime, _PercentRecorded))

            ' If the open file counter value has changed status = closed, don't continue and update the last recorded time as they're no longer valid for the current file
            If fileCounter <> _OpenedFileCounter Or Status = StatusEnum.Closed Then Exit Sub

            ' Updated only after the event, so a file that changed during the event does not carry
            ' its time to the next file.
            _LastRecordedTime = _RecordedTime
        End If

        ' Reaching the limit pauses first, so no more audio is written while handlers decide
        ' between save and abandon.
        If _Status = StatusEnum.Recording And _RecordedTime >= _MaximumLength Then
            Me.PauseRecording()

            _DebugWriter.Append($"Reached Max Length ({_MaximumLength.ToString}), Raising PreviewSaveRecordingEvent")

            ' Cancel starts False, so the file is saved unless a handler sets it.
            Dim evPreview As New PreviewSaveRecordingEventArgs(False, GetRecordingInformation)

            RaiseEvent PreviewSaveRecording(Me, evPreview)

            ' If a handler already closed, abandoned or restarted the file, the counter differs
            ' and nothing more is done here.
            If fileCounter = _OpenedFileCounter Then
                If evPreview.Cancel = True Then
                    _DebugWriter.Append("cancelled, calling AbandonRecording")
                    AbandonRecording()
                Else
                    _DebugWriter.Append("not cancelled, calling CloseAndSaveRecording")
                    CloseAndSaveRecording(Nothing)
                End If
            Else
                _DebugWriter.Append("File changed, no further action")
            End If
            evPreview = Nothing
        End If
    End Sub
    Public Event LevelsChanged(sender As AudioRecorderBase, e As LevelChangedEventArgs)
    Private _Levels As LevelsStructure
    ''' <summary>
    ''' Set only by derived code; LevelsChanged fires with the new value only when it differs.
    ''' </summary>
    Public Property Levels As LevelsStructure
        Get
            Return Me._Levels
        End Get
        Protected Set(value As LevelsStructure)
            If Not _Levels.Equals(value) Then
                _Levels = value
                RaiseEvent LevelsChanged(Me, New LevelChangedEventArgs(_Levels))
            End If
        End Set
    End Property
    Public Sub New()
        ' Field initializers run before this line, so the settings value replaces the 50
        ' millisecond default.
        LevelTriggerPreRoll = SmoothStreamSettings.Current.RecordingLevelTriggerPreRoll
    End Sub
    Private _LevelTriggerPreRoll As TimeSpan = TimeSpan.FromSeconds(0.05F) ' 50 milliseconds
    ''' <summary>
    ''' The length of audio that is kept in a pre-roll buffer
    '''   to get the complete audio from the start of a level-triggered recording
    ''' </summary>
    Public Property LevelTriggerPreRoll As TimeSpan
        Get
            Return _LevelTriggerPreRoll
        End Get
        Set(value As TimeSpan)
            If Not _LevelTriggerPreRoll.Equals(value) Then
                _LevelTriggerPreRoll = value
            End If
        End Set
    End Property
End Class
End Namespace
