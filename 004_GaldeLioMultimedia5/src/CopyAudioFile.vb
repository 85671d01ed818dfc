' Copies, trims, resamples and joins audio files into one destination file through the PSq audio
' COM libraries. It can normalise by peak or RMS level, trim quiet audio at the start, mix the end
' of one source into the start of the next, and scan backwards for where audible audio ends. A
' destination is opened by CreateDestinationFile (or inside CopyAudioFile), sources are appended
' by AddFile or AddSamples, and FinishDestAudioFile writes any held-back tail and closes the file;
' AbandonDestAudioFile closes and deletes it instead. The destination handle, the held-back tail
' samples and the last result code are instance state shared by all these calls, so one instance
' builds one destination at a time. Long operations report through the Scan and Add events, whose
' ByRef cancel flag lets a handler stop the work.
Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Common5
Imports PSqAUDIOCOMPRESS2Lib
Imports PSqAUDIOFILE2Lib
Imports PSqAUDIOINFORMATION2Lib
Imports PSqAUDIOTRANSFORM2Lib


Public Class CopyAudioFile
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for the named property; the setters below call it only after the
    ''' stored value has changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Free text for callers; nothing else in the class reads it.
    ''' </summary>
    Private _CopyDescription As String
    Public Property CopyDescription As String
        Get
            Return Me._CopyDescription
        End Get
        Set(value As String)
            ' Notification also fires whenever the stored value is Nothing, even if the new value
            ' is Nothing too, because Equals is only tried on a non-null current value.
            If (_CopyDescription Is Nothing OrElse Not _CopyDescription.Equals(value)) Then
                Me._CopyDescription = value
                Me.NotifyPropertyChanged("CopyDescription")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AddFromFile checks this before its scan pass; with it off no level scan is done and the
    ''' scale factor stays 100.
    ''' </summary>
    Private _Normalise As Boolean
    Public Property Normalise As Boolean
        Get
            Return Me._Normalise
        End Get
        Set(value As Boolean)
            If (Me._Normalise <> value) Then
                Me._Normalise = value
                Me.NotifyPropertyChanged("Normalise")
            End If
        End Set
    End Property
    Private _NormalisePercentage As Single
    ''' <summary>
    ''' Target level in percent of full scale. In Peak mode the loudest level is scaled to it; in
    ''' RMS mode the level at the 95% window is scaled to it, limited so the peak stays at or below
    ''' 100.
    ''' </summary>
    Public Property NormalisePercentage As Single
        Get
            Return Me._NormalisePercentage
        End Get
        Set(value As Single)
            ' The incoming value is first passed through ToRange with bounds 0.00001 and 100, so
            ' the change check and the stored value both use that result rather than the raw
            ' input.
            value = ModGeneral.ToRange(value, 0.00001F, 100.0F)
            If (Not Me._NormalisePercentage.Equals(value)) Then
                Me._NormalisePercentage = value
                Me.NotifyPropertyChanged("NormalisePercentage")
            End If
        End Set
    End Property

    Private _NormalisationMode As NormaliseModeEnum
    ''' <summary>
    ''' Chooses how AddFromFile measures a source before scaling it; Peak is set by the constructor.
    ''' </summary>
    Public Property NormalisationMode As NormaliseModeEnum
        Get
            Return Me._NormalisationMode
        End Get
        Set(value As NormaliseModeEnum)
            If (Me._NormalisationMode <> value) Then
                Me._NormalisationMode = value
                Me.NotifyPropertyChanged("NormalisationMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Peak scales by the single loudest level found; RMS scales by the level at the 95% point of
    ''' the sorted 50 ms window levels.
    ''' </summary>
    Public Enum NormaliseModeEnum
        Peak
        RMS
    End Enum

    Private _AutoTop As Boolean
    ''' <summary>
    ''' When set, AddFromFile trims leading audio below AutoTopThreshold before anything is written.
    ''' Chunks that are entirely below the threshold are dropped, and the first chunk with anything
    ''' left ends the trimming.
    ''' </summary>
    Public Property AutoTop As Boolean
        Get
            Return Me._AutoTop
        End Get
        Set(value As Boolean)
            If (Me._AutoTop <> value) Then
                Me._AutoTop = value
                Me.NotifyPropertyChanged("AutoTop")
            End If
        End Set
    End Property
    Private _AutoTopThreshold As Single
    ''' <summary>
    ''' Threshold in percent for auto-top trimming.
    ''' </summary>
    Public Property AutoTopThreshold As Single
        Get
            Return Me._AutoTopThreshold
        End Get
        Set(value As Single)
            ' Same ToRange bounds as NormalisePercentage; the percentage is converted with
            ' PercentToDB before it reaches TrimLeft.
            value = ModGeneral.ToRange(value, 0.00001F, 100.0F)
            If (Not Me._AutoTopThreshold.Equals(value)) Then
                Me._AutoTopThreshold = value
                Me.NotifyPropertyChanged("AutoTopThreshold")
            End If
        End Set
    End Property

    Private _AutoTopTimeDiscarded As TimeSpan
    ''' <summary>
    ''' Total time removed by auto-top in the most recent AddFromFile call. It is reset to zero at
    ''' the start of each call and only grows while trimming is active; only this class can set it.
    ''' </summary>
    Public Property AutoTopTimeDiscarded As TimeSpan
        Get
            Return _AutoTopTimeDiscarded
        End Get
        Private Set(value As TimeSpan)
            If (Me._AutoTopTimeDiscarded <> value) Then
                Me._AutoTopTimeDiscarded = value
                Me.NotifyPropertyChanged("AutoTopTimeDiscarded")
            End If
        End Set
    End Property

    Private _MixVolume As Single
    ''' <summary>
    ''' Volume passed for both arrays when held-back tail audio is mixed with the start of the next
    ''' added source; the constructor sets it to DEFMIXVOLUME.
    ''' </summary>
    Public Property MixVolume As Single
        Get
            Return Me._MixVolume
        End Get
        Set(value As Single)
            ' Passed through ToRange with bounds 0.00001 and 100 before the change check.
            value = ModGeneral.ToRange(value, 0.00001F, 100.0F)
            If (Not Me._MixVolume.Equals(value)) Then
                Me._MixVolume = value
                Me.NotifyPropertyChanged("MixVolume")
            End If
        End Set
    End Property

#Region "CopyAudioFile Members"
#Region "Normalisation code"
    ''' <summary>
    ''' This returns the highest level as a percentage of full scale. The channel results passed
    ''' ByRef are thrown away. The buffer address is pointer-sized, so it also works in 64-bit
    ''' processes.
    ''' </summary>
    <Runtime.InteropServices.DllImport("psAudio.dll", EntryPoint:="AudioScanBufferForMaxLevel", ExactSpelling:=True, SetLastError:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi)> Private Shared Function psAudioScanBufferForMaxLevel(pBuffer As IntPtr, BufLen As Integer, NumberChannels As Short, ByRef pMaxLeftLevel As Single, ByRef pMaxRightLevel As Single, volStep As Short) As Single
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' Each Start and Progress event passes cancel ByRef. A handler that sets it to True stops the
    ''' running method, which then returns Cancelled or, for a conversion, an empty path. The
    ''' matching End event is skipped, except when the cancel comes from the final 100% scan
    ''' progress event.
    ''' </summary>
    Public Event ScanAudioStartEvent(ByRef cancel As Boolean)
    Public Event ScanAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean)
    Public Event ScanAudioEndEvent()
    Public Event AddAudioStartEvent(ByRef cancel As Boolean)
    Public Event AddAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean)
    Public Event AddAudioEndEvent()
#End Region
#Region "variables"
    ''' <summary>
    ''' Sources are read and scanned one second (SampleRate × SECS_TO_READ frames) per ReadFile
    ''' call.
    ''' </summary>
    Private Const SECS_TO_READ As Integer = 1
    ''' <summary>
    ''' RMS is measured over windows of this many milliseconds; at 44100 Hz that is 2205 frames per
    ''' window.
    ''' </summary>
    Private Const RMS_BUF_MSECS As Integer = 50
    ''' <summary>
    ''' Initial MixVolume set by the constructor.
    ''' </summary>
    Private Const DEFMIXVOLUME As Integer = 75


    ''' <summary>
    ''' Tail samples held back by an AddFromFile call with retainLastSecs, as interleaved
    ''' destination-format values. They outlive that call and are mixed into the start of the next
    ''' added source or written unmixed by FinishDestAudioFile.
    ''' </summary>
    Private iArrRetained() As Short
    ''' <summary>
    ''' Length of iArrRetained in frames (values divided by destination channels); zero means
    ''' nothing is held back. While it is positive, AddFromFile reads no more than this many frames
    ''' per chunk.
    ''' </summary>
    Private lRetainedSamples As Integer

    ''' <summary>
    ''' Per-file state: the open library file, its format and its running length. As a structure it
    ''' is copied by value, so the helpers take it ByRef to change the caller's copy.
    ''' </summary>
    Private Structure CopyFile
        Dim NCTFile As PSqAUDIOFILE2Lib.AudioFile2
        Dim AudioFormat As AudioFormat
        Dim Length As TimeSpan
        Dim TotalSamples As Integer
    End Structure

    ''' <summary>
    ''' Zero means success (Success is an alias of OK) and every failure is negative, so callers
    ''' test results against 0.
    ''' </summary>
    Public Enum CopyResultEnum
        OK = 0
        Success = OK
        InvalidSourceFile = -1
        InvalidDestFile = -2
        InvalidSamplerate = -3
        InvalidChannels = -4
        OpenSourceFileFail = -5
        InvalidStartTime = -6
        InvalidEndTime = -7
        StartLaterThanEnd = -8
        InitCompressionFail = -9
        OpenDestFileFail = -10
        NoDestFileFormat = -11
        InvalidDestinationFormat = -12
        InvalidRetainTime = -13
        Cancelled = -14
        DelExistingDestFileFail = -15
    End Enum

    ''' <summary>
    ''' The destination being built. Its NCTFile is Nothing until a destination is created and again
    ''' after it is closed; AddFile, AddSamples and AddFromFile check this before doing anything.
    ''' </summary>
    Private tyDestination As New CopyFile
    ''' <summary>
    ''' Shared transform object. Its ArrayChannels and ArrayFrequency are switched between source
    ''' and destination format inside AddFromFile to match the arrays it is given at each step.
    ''' </summary>
    Private _NCTTransform As AudioTransform2
    ''' <summary>
    ''' Converts source-format arrays to 16-bit PCM at the destination rate and channel count when
    ''' those differ; AddFromFile reconfigures it on each call.
    ''' </summary>
    Private _NCTCompress As AudioCompress2

#End Region

    ''' <summary>
    ''' Validates the destination parameters in a fixed order (name, params, format, format type,
    ''' sample rate, channels) and stops at the first failure with the matching code. It then opens
    ''' the file through OpenDstAudioFile and records its name. Every result is also stored in
    ''' _LastErrorCode.
    ''' </summary>
    Private Function CreateDstFile(fileName As String, params As CreateDestFileParams, ByRef tyFile As CopyFile, silentMode As Boolean) As CopyResultEnum
        Dim sMsg As String = "Start CreateDstFile"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)

        If fileName = "" Then
            Me._LastErrorCode = CopyResultEnum.InvalidDestFile
            sMsg = "Finish CreateDstFile:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode
        End If
        If params Is Nothing Then
            Me._LastErrorCode = CopyResultEnum.InvalidDestFile
            sMsg = "Finish CreateDstFile:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode
        End If

        With params
            If params.DestinationFormat Is Nothing Then
                Me._LastErrorCode = CopyResultEnum.NoDestFileFormat
                sMsg = "Finish CreateDstFile:" & Me._LastErrorCode.ToString
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return Me._LastErrorCode
            End If
            With params.DestinationFormat
                If .FormatType <= AudioFormat.FormatTypeEnum.None Then
                    Me._LastErrorCode = CopyResultEnum.InvalidDestinationFormat
                    sMsg = "Finish CreateDstFile:" & Me._LastErrorCode.ToString
                    ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                    Return Me._LastErrorCode
                End If
                ' Rate and channel checks are delegated to Multimedia5Shared; a False result maps
                ' to InvalidSamplerate or InvalidChannels.
                If Multimedia5Shared.CheckSampleRate(.SampleRate) = False Then
                    Me._LastErrorCode = CopyResultEnum.InvalidSamplerate
                    sMsg = "Finish CreateDstFile:" & Me._LastErrorCode.ToString
                    ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                    Return Me._LastErrorCode
                End If
                If Multimedia5Shared.CheckNumberChannels(.Channels) = False Then
                    Me._LastErrorCode = CopyResultEnum.InvalidChannels
                    sMsg = "Finish CreateDstFile:" & Me._LastErrorCode.ToString
                    ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                    Return Me._LastErrorCode
                End If
            End With

            ' The destination keeps a reference to the caller's AudioFormat object, not a copy, so
            ' OpenDstAudioFile reads the same instance the caller filled in.
            tyFile.AudioFormat = params.DestinationFormat
            ' A failed delete of an existing file is reported as DelExistingDestFileFail, and every
            ' other failure as OpenDestFileFail.
            Select Case OpenDstAudioFile(fileName, tyFile, params.DestFileAttributes, silentMode)
                Case CopyResultEnum.OK
                    'all is well, do nothing
                Case CopyResultEnum.DelExistingDestFileFail
                    'Delete failed, but file does not exist (maybe)
                    sMsg = "OpenDstAudioFile failed to delete an existing dest file"
                    Me._LastErrorCode = CopyResultEnum.DelExistingDestFileFail
                    Return Me._LastErrorCode
                Case Else
                    Me._LastErrorCode = CopyResultEnum.OpenDestFileFail
                    Return Me._LastErrorCode
            End Select
            ' Set only after the file opened, so AbandonDestAudioFile has a name to delete only
            ' once a file exists.
            Me.CurrentDestinationFilename = fileName
            Me._LastErrorCode = CopyResultEnum.OK
            sMsg = "Finish CreateDstFile:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode

        End With
    End Function

    ''' <summary>
    ''' Opens a new destination for a sequence of AddFile or AddSamples calls, which fail with
    ''' InvalidDestFile until this succeeds. FinishDestAudioFile or AbandonDestAudioFile ends the
    ''' sequence. silentMode is passed down to the error reporting of the file helpers.
    ''' </summary>
    Public Function CreateDestinationFile(destFileName As String, params As CreateDestFileParams, Optional silentMode As Boolean = False) As CopyResultEnum
        Return CreateDstFile(destFileName, params, tyDestination, silentMode)
    End Function

    ''' <summary>
    ''' Appends a frame range of an opened source to tyDestination. With Normalise set, it first
    ''' reads the whole range to measure its level and derive m_sCurItemScaleFactor, then seeks
    ''' back. It then reads the range again in one-second chunks, converting, trimming, amplifying,
    ''' mixing with held-back audio and writing each chunk. When retainLastSecs is positive, the
    ''' final part is kept in memory as the new held-back tail instead of being written. The
    ''' cancelled argument only carries handler results between events inside this call.
    ''' </summary>
    Private Function AddFromFile(ByRef tySource As CopyFile, startTime As TimeSpan, endTime As TimeSpan, retainLastSecs As TimeSpan, cancelled As Boolean) As CopyResultEnum
        Dim sMsg As String = "Start AddFromFile"      'initialise for error 
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)
        'function gets called 1 sec at a time, so allow for max number of samples
        Dim iArrS() As Short            'non-normalised audio Sample read from NCT file
        Dim iMaxLevel As Single

        Dim stSample As Integer  'First Sample to add from source file
        Dim endSample As Integer 'Last Sample to add from source file
        Dim lSampleFromDest As Integer  'Where to start reading samples from dest file
        Dim iChannels As Short
        Dim iDestChannels As Short      'number of channels in the destination file

        Dim bCompress As Boolean     'set if we are also compressing the samples
        Dim lSrcCount As Integer     'total number of samples in source file
        Dim i As Integer             'index to source samples 
        Dim lRetainStart As Integer     'sample number in source file where 'retain time' begins

        Dim iArrBytes() As Byte
        Dim iBytesTotal As Integer
        Dim lAutoTopStart As Double
        Dim bY As Boolean
        Dim bReadToEnd As Boolean       'set if we read up to the end of the source file
        Dim iLastPercentComplete As Short
        Dim iPercentComplete As Short
        Dim bRetainFile As Boolean
        Dim iArrTempFile() As Short
        Dim lTempSamples As Integer
        Dim lSamplesRead As Integer

        Dim sModScale As Single
        Dim iCount As Integer
        Dim iBytesReadForSecs As Integer
        Dim iBytesToRead As Integer
        Dim hBuf As IntPtr
        Dim sRMSResults() As Double
        Dim iSamplesForRMS As Integer
        Dim dblTotalLeft As Double
        Dim dblTotalRight As Double
        Dim iSamplesRead As Short
        Dim iRMSCount As Integer
        Dim iRMSIndex As Integer

        ReDim iArrTempFile(0)        'to avoid error in AddSamples on first pass if we have nothing to add
        ' Placeholder size; the RMS branch resizes it to the real window count.
        ReDim sRMSResults(SECS_TO_READ - 1)
        ' Reset so the property reports only this call's trimming.
        Me.AutoTopTimeDiscarded = TimeSpan.Zero

        If tySource.NCTFile Is Nothing Then
            Me._LastErrorCode = CopyResultEnum.InvalidSourceFile
            Return Me._LastErrorCode
        End If
        If tyDestination.NCTFile Is Nothing Then
            sMsg = "AddFromFile: NCTFile is nothing "
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Me._LastErrorCode = CopyResultEnum.InvalidDestFile
            Return Me._LastErrorCode
        End If
        bReadToEnd = True
        lSampleFromDest = 0
        With tySource.AudioFormat
            iChannels = .Channels
            '++ return error if startTime is invalid i.e. after LastTime
            'do not open the start file or end file until we know everything is OK
            If startTime = TimeSpan.FromSeconds(-1) Then
                startTime = TimeSpan.Zero
                stSample = 0
            Else
                sMsg = "Checking start time"
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
                If startTime = TimeSpan.FromSeconds(-1) Or startTime > tySource.Length Then
                    Me._LastErrorCode = CopyResultEnum.InvalidStartTime
                    sMsg = "Finish AddFromFile:" & Me._LastErrorCode.ToString
                    ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                    Return Me._LastErrorCode
                End If
                ' Start frame from seconds, e.g. 2.5 s at 44100 Hz gives frame 110250; the Double
                ' result is rounded when assigned to the Integer.
                stSample = startTime.TotalSeconds * .SampleRate
            End If
        End With
        With tyDestination
            ' −1 second is the sentinel for "to the end of the source".
            If endTime = TimeSpan.FromSeconds(-1) Then
                endTime = tySource.Length   'end of file
                endSample = tySource.TotalSamples
            Else
                ' An end time that reaches the source length once both are rounded to milliseconds
                ' also means end of file, e.g. 10.0004 s against a 10.000 s source.
                If Math.Round(endTime.TotalSeconds, 3) >= Math.Round(tySource.Length.TotalSeconds, 3) Then
                    endTime = tySource.Length       'end of file
                    endSample = tySource.TotalSamples
                Else
                    endSample = endTime.TotalSeconds * tySource.AudioFormat.SampleRate
                    ' Only an explicit end before the file end clears bReadToEnd. While it stays
                    ' True, chunks are not capped at lSrcCount, so reading continues until
                    ' ReadFile returns no data.
                    bReadToEnd = False
                End If
            End If
            sMsg = "Checking stSample"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)


            ' Equal start and end pass this check and give a zero-length range.
            If stSample > endSample Then
                Me._LastErrorCode = CopyResultEnum.StartLaterThanEnd
                sMsg = "Finish AddFromFile:" & Me._LastErrorCode.ToString
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return Me._LastErrorCode
            End If
            ' Frames to add; also the divisor of the progress percentages.
            lSrcCount = endSample - stSample
            If retainLastSecs > TimeSpan.Zero Then
                ' Frame offset, counted from stSample, where held-back audio begins, passed
                ' through ToRange with bounds 0 and lSrcCount. E.g. 441000 frames with 2.5 s
                ' retained at 44100 Hz gives 441000 − 110250 = 330750. −1 means nothing is
                ' retained.
                lRetainStart = ModGeneral.ToRange(lSrcCount - (retainLastSecs.TotalSeconds * tySource.AudioFormat.SampleRate), 0, lSrcCount)
            Else
                lRetainStart = -1
            End If

            'First set up to find the peak level of the file - for normalising
            iDestChannels = .AudioFormat.Channels
            bCompress = False           ' don't compress now
            ' Conversion through _NCTCompress is used only when rate or channel count differ; bit
            ' depth is not compared.
            If tySource.AudioFormat.SampleRate <> .AudioFormat.SampleRate Or tySource.AudioFormat.Channels <> .AudioFormat.Channels Then bCompress = True
        End With
        ' Transform set to the source format for the scan pass, whose HighPassFilter works on
        ' source arrays.
        With _NCTTransform
            .ArrayChannels = tySource.AudioFormat.Channels
            .ArrayFrequency = tySource.AudioFormat.SampleRate
        End With
        ' 100 means unity gain. It stays 100 when normalising is off, the range is empty or no
        ' level was found.
        m_sCurItemScaleFactor = 100
        If _Normalise = True And lSrcCount > 0 Then       'find peak level and compute scale factor for adding
            ' Unmanaged buffer for the level scanner, sized as rate × 4 × SECS_TO_READ × 2 bytes
            ' from the larger of the two rates; one second of stereo 16-bit source needs rate × 4
            ' bytes. It is freed on every exit from the scan, including cancellation.
            hBuf = Runtime.InteropServices.Marshal.AllocHGlobal(Math.Max(tySource.AudioFormat.SampleRate * 4 * SECS_TO_READ, tyDestination.AudioFormat.SampleRate * 4 * SECS_TO_READ) * 2)
            RaiseEvent ScanAudioStartEvent(cancelled)
            If cancelled Then
                Runtime.InteropServices.Marshal.FreeHGlobal(hBuf)
                AddFromFile = CopyResultEnum.Cancelled
                GoTo GetOutOfHere
            End If

            ' The scan starts at the first requested frame; the add pass seeks here again because
            ' the scan moves the read position.
            tySource.NCTFile.SeekFile(stSample, PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)

            ' Per-item results are reset so the public read-only properties describe this source
            ' only.
            m_sCurItemMaxPercentage = 0
            m_iCurItemPeakValue = 0
            iCount = 0

            If _NormalisationMode = NormaliseModeEnum.RMS Then
                ' Window size in frames: 44100 Hz × 0.05 = 2205. The results array then gets one
                ' slot per whole window plus one, e.g. 441000 / 2205 = 200 gives indices 0 to 200.
                iSamplesForRMS = tySource.AudioFormat.SampleRate * (RMS_BUF_MSECS / 1000)
                ReDim sRMSResults(lSrcCount / iSamplesForRMS)
            End If

            bY = (_AutoTop = False)
            ' −1 forces the first progress event.
            iLastPercentComplete = -1
            iRMSIndex = 0
            Do
                ' Progress is raised only when the whole percentage changes, so a long file gives
                ' roughly one event per percent rather than one per chunk.
                iPercentComplete = ToRange(100 * (iCount / lSrcCount), 0, 100)
                If iPercentComplete <> iLastPercentComplete Then
                    RaiseEvent ScanAudioProgressEvent(iPercentComplete, cancelled)
                    If cancelled Then
                        Runtime.InteropServices.Marshal.FreeHGlobal(hBuf)
                        GoTo GetOutOfHere
                    End If
                    iLastPercentComplete = iPercentComplete
                End If
                ' ReadFile is asked for frames (rate × seconds). The array it returns holds
                ' interleaved values, which is why frame counts below divide its length by the
                ' channel count.
                iBytesReadForSecs = tySource.AudioFormat.SampleRate * SECS_TO_READ
                ' Only an explicit end time caps the last chunk at the remaining frames.
                If (iCount + iBytesReadForSecs > lSrcCount) AndAlso Not bReadToEnd Then
                    iBytesReadForSecs = lSrcCount - iCount
                End If
                ' A zero or negative chunk size means an explicit end has been reached.
                If iBytesReadForSecs <= 0 Then
                    Exit Do
                End If

                iArrS = tySource.NCTFile.ReadFile(iBytesReadForSecs)
                ' An empty or single-value result ends the scan.
                If iArrS.GetUpperBound(0) <= 0 Then Exit Do
                lSamplesRead = (iArrS.GetUpperBound(0) + 1) / iChannels
                iCount += lSamplesRead
                iBytesToRead = iArrS.GetUpperBound(0) + 1
                ' Marshal.Copy counts Short elements, so iBytesToRead is a count of 16-bit values
                ' here, not bytes.
                Runtime.InteropServices.Marshal.Copy(iArrS, 0, hBuf, iBytesToRead)
                ' Buffers shorter than 24 values are not scanned and count as level 0.
                If iBytesToRead >= 24 Then
                    iMaxLevel = psAudioScanBufferForMaxLevel(hBuf, iBytesToRead, iChannels, 0, 0, CShort(24))
                Else
                    iMaxLevel = 0
                End If
                ' The running maximum is kept both as a percent of full scale and as a 16-bit
                ' value, e.g. 50% gives 0.5 × 32767 = 16383.5, stored in the Short as 16384.
                If iMaxLevel > m_sCurItemMaxPercentage Then
                    m_sCurItemMaxPercentage = iMaxLevel
                    m_iCurItemPeakValue = (m_sCurItemMaxPercentage / 100) * 32767
                End If


                Select Case _NormalisationMode
                    Case NormaliseModeEnum.RMS
                        'Now accumulate the samples for RMS value
                        lSampleFromDest = 0
                        dblTotalLeft = 0
                        dblTotalRight = 0
                        iSamplesRead = 0
                        iRMSCount = 0
                        ' RMS sums use the array after HighPassFilter. The peak percentage above
                        ' came from the unfiltered chunk, but the loop below may still raise
                        ' m_iCurItemPeakValue with filtered values.
                        _NCTTransform.HighPassFilter(iArrS, 150, 390)
                        ' Steps one frame at a time. Mono adds only the first channel; stereo adds
                        ' both channels of the frame and skips a trailing half-frame.
                        For i = 0 To UBound(iArrS) Step iChannels   'read the samples

                            If iChannels = 1 Then
                                If iArrS(i) > m_iCurItemPeakValue Then m_iCurItemPeakValue = iArrS(i)
                                dblTotalLeft += iArrS(i) ^ 2
                            Else
                                If i + 1 <= iArrS.GetUpperBound(0) Then
                                    For c = 0 To 1
                                        If iArrS(i + c) > m_iCurItemPeakValue Then m_iCurItemPeakValue = iArrS(i + c)
                                    Next
                                    dblTotalLeft += iArrS(i) ^ 2
                                    dblTotalRight += iArrS(i + 1) ^ 2
                                End If
                            End If
                            iSamplesRead += 1
                            ' Each full window becomes one dB value: stereo averages the two sums,
                            ' the root mean square is taken and 20·log10(rms/32767) converts it,
                            ' e.g. rms 3276.7 gives −20 dB. A silent window is given rms 1, about
                            ' −90.3 dB, so the logarithm stays finite.
                            If iSamplesRead >= iSamplesForRMS Then
                                If iChannels = 2 Then
                                    dblTotalLeft = (dblTotalLeft + dblTotalRight) / 2
                                End If
                                If dblTotalLeft > 0 Then
                                    dblTotalLeft = Math.Sqrt(dblTotalLeft / iSamplesRead)
                                Else
                                    dblTotalLeft = 1
                                End If
                                dblTotalLeft = 20 * (Math.Log(dblTotalLeft / 32767) / Math.Log(10))
                                ' The index is advanced before storing. Windows beyond the array
                                ' size still advance it but are not stored.
                                iRMSIndex += 1
                                If iRMSIndex < sRMSResults.Count Then
                                    sRMSResults(iRMSIndex) = dblTotalLeft
                                End If
                                dblTotalLeft = 0
                                dblTotalRight = 0
                                iSamplesRead = 0
                            End If

                        Next
                End Select
            Loop

            ' Sort ascending and take the value at 95% of the window count, capped at the last
            ' index; e.g. 200 windows picks index 190. DBToPercent turns that dB value back into
            ' percent.
            If _NormalisationMode = NormaliseModeEnum.RMS And iRMSIndex > 0 Then
                Array.Sort(sRMSResults)
                lSampleFromDest = CInt(iRMSIndex * 0.95)
                If lSampleFromDest > sRMSResults.GetUpperBound(0) Then
                    lSampleFromDest = sRMSResults.GetUpperBound(0)
                End If
                iMaxLevel = ToRange(_NCTTransform.DBToPercent(sRMSResults(lSampleFromDest)), 0, 100)
                ' E.g. a target of 50 with a 95% level of 20 gives 2.5. If the peak is 60, 60 ×
                ' 2.5 = 150 exceeds 100, so the factor becomes 100/60 ≈ 1.667 and the stored scale
                ' factor about 166.7. A level of 0 keeps 100.
                If iMaxLevel > 0 Then
                    'Now we have the 95% value for this file, compute the scale factor for amplifying the samples
                    sModScale = _NormalisePercentage / iMaxLevel
                    'ensure we won't exceed a 100% value with the scale factor
                    If m_sCurItemMaxPercentage * sModScale > 100 Then
                        sModScale = 100 / m_sCurItemMaxPercentage
                    End If
                    'this factor scales the audio values
                    m_sCurItemScaleFactor = sModScale * 100
                End If
            Else    'peak
                ' Peak mode example: peak 50% with a target of 90 gives 100 × 90/50 = 180. A
                ' silent source (peak 0) keeps 100.
                If m_sCurItemMaxPercentage > 0 Then
                    'Now we have the peak value for this file, compute the scale factor for amplifying the samples
                    m_sCurItemScaleFactor = 100 * (_NormalisePercentage / m_sCurItemMaxPercentage)
                End If
            End If
            ' The final 100% event can still cancel. That is checked after the buffer is freed,
            ' and ScanAudioEndEvent has already fired by then.
            RaiseEvent ScanAudioProgressEvent(100, cancelled)
            RaiseEvent ScanAudioEndEvent()
            If hBuf <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.FreeHGlobal(hBuf)
            End If

            If cancelled Then
                AddFromFile = CopyResultEnum.Cancelled
                GoTo GetOutOfHere
            End If
        End If
        ' From here on, arrays are in destination format after any conversion, so the transform is
        ' switched to match before TrimLeft, Amplify and MixArrays use it.
        With _NCTTransform
            .ArrayChannels = tyDestination.AudioFormat.Channels
            .ArrayFrequency = tyDestination.AudioFormat.SampleRate
        End With
        With _NCTCompress
            ' The encoder is set up on every call, even when bCompress is False and EncodeArray is
            ' never called.
            .SetFormatArray(tySource.AudioFormat.SampleRate, tySource.AudioFormat.Channels)
            .SetFormatPCM(tyDestination.AudioFormat.SampleRate, tyDestination.AudioFormat.Channels, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
            .InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)
        End With
        With tyDestination
            'Now set up to read and add the sampled 
            RaiseEvent AddAudioStartEvent(cancelled)
            If cancelled Then
                AddFromFile = CopyResultEnum.Cancelled
                GoTo GetOutOfHere
            End If

            'read the source sample for adding to the destination
            tySource.NCTFile.SeekFile(stSample, PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)
            iCount = 0
            ' bY becomes True once audio may be written: at once without AutoTop, otherwise at the
            ' first chunk that keeps audio through TrimLeft.
            bY = (_AutoTop = False)

            Do
                ' Max keeps the divisor at 1 or more when start and end are equal.
                iPercentComplete = ToRange(100 * (iCount / ModGeneral.Max(lSrcCount, 1)), 0, 100)
                If iPercentComplete <> iLastPercentComplete Then
                    RaiseEvent AddAudioProgressEvent(iPercentComplete, cancelled)
                    If cancelled Then
                        AddFromFile = CopyResultEnum.Cancelled
                        Exit Do
                    End If
                    iLastPercentComplete = iPercentComplete
                End If
                'now read the samples to add
                iBytesReadForSecs = tySource.AudioFormat.SampleRate * SECS_TO_READ
                ' Chunking around the retain point: a chunk is shortened to end exactly at
                ' lRetainStart, and from there all remaining frames are read in one call and held.
                ' E.g. with lRetainStart 330750 and chunks of 44100, after 308700 frames the next
                ' chunk is cut to 22050, then 110250 frames are read together.
                If lRetainStart >= 0 Then
                    If iCount >= lRetainStart Then
                        bRetainFile = True
                        iBytesReadForSecs = lSrcCount - iCount
                    Else
                        If iCount + iBytesReadForSecs >= lRetainStart Then
                            iBytesReadForSecs = lRetainStart - iCount
                        End If
                    End If
                End If
                If iCount + iBytesReadForSecs > lSrcCount AndAlso Not bReadToEnd Then
                    iBytesReadForSecs = lSrcCount - iCount
                End If
                ' While earlier held-back audio remains, each chunk is at most its length, so the
                ' mix uses it up in step.
                If lRetainedSamples > 0 Then
                    iBytesReadForSecs = Math.Min(lRetainedSamples, iBytesReadForSecs)
                End If
                If iBytesReadForSecs <= 0 Then
                    Exit Do
                End If
                iArrS = tySource.NCTFile.ReadFile(iBytesReadForSecs)
                If UBound(iArrS) < 0 Then
                    Exit Do
                Else
                    lSamplesRead = (iArrS.GetUpperBound(0) + 1) / iChannels
                    iCount += lSamplesRead
                End If

                ' EncodeArray returns bytes, which are copied back into a Short array of half the
                ' byte count, e.g. 88200 bytes become 44100 values.
                If bCompress = True Then
                    iArrBytes = _NCTCompress.EncodeArray(iArrS)
                    iBytesTotal = (UBound(iArrBytes) - LBound(iArrBytes)) + 1
                    ReDim iArrS(iBytesTotal / 2 - 1)
                    System.Buffer.BlockCopy(iArrBytes, 0, iArrS, 0, iBytesTotal)
                End If
                ' Auto-top: TrimLeft removes leading audio below the threshold, and the removed
                ' frames are added to AutoTopTimeDiscarded. E.g. 44100 frames cut to 22050 at
                ' 44100 Hz adds 0.5 s. Chunks before the first one that keeps audio are never
                ' written.
                If _AutoTop And Not bY Then
                    lAutoTopStart = (iArrS.GetUpperBound(0) + 1) / iDestChannels
                    _NCTTransform.TrimLeft(iArrS, _NCTTransform.PercentToDB(_AutoTopThreshold), 0)
                    Me.AutoTopTimeDiscarded += TimeSpan.FromSeconds((lAutoTopStart - ((iArrS.GetUpperBound(0) + 1) / iDestChannels)) / tyDestination.AudioFormat.SampleRate)

                    If UBound(iArrS) > 0 Then
                        bY = True
                    End If
                End If
                If bY Then
                    'First amplify it if Normalised
                    If _Normalise AndAlso m_sCurItemScaleFactor <> 100 Then
                        _NCTTransform.Amplify(iArrS, m_sCurItemScaleFactor)
                    End If
                    lSamplesRead = (iArrS.GetUpperBound(0) + 1) / iDestChannels
                    ' Mixing with held-back audio gives both arrays MixVolume. If this chunk
                    ' covers all held-back frames they are released. Otherwise the used prefix, as
                    ' many values as the mixed chunk holds, is shifted out and lRetainedSamples is
                    ' recalculated in frames.
                    If lRetainedSamples > 0 Then
                        ' mix sample from dest file if not adding
                        If UBound(iArrRetained) > 0 Then
                            iArrS = _NCTTransform.MixArrays(iArrS, _MixVolume, iArrRetained, _MixVolume)
                        End If
                        If lSamplesRead >= lRetainedSamples Then
                            iArrRetained = Nothing
                            lRetainedSamples = 0

                        Else    'we are not writing everything in the mix-in file, remove the samples
                            ' lSampleFromDest is reused here as a value offset into iArrRetained,
                            ' not a frame number.
                            lSampleFromDest = iArrS.GetUpperBound(0) + 1 'First Sample in a ReDim Preserve from the end
                            iBytesReadForSecs = iArrRetained.GetUpperBound(0) + 1 - lSampleFromDest
                            System.Array.ConstrainedCopy(iArrRetained, lSampleFromDest, iArrRetained, 0, iBytesReadForSecs)
                            ReDim Preserve iArrRetained(iBytesReadForSecs - 1)
                            lRetainedSamples = (UBound(iArrRetained) + 1) / iDestChannels

                        End If

                    End If
                    ' In the retain region, chunks go into iArrTempFile instead of the file. The
                    ' first one starts the buffer through DuplicateArray, and later ones are
                    ' appended with ReDim Preserve and ConstrainedCopy.
                    If bRetainFile Then
                        ' We've already written one file. This is the one to retain
                        If lTempSamples > 0 Then '  we already have a temp file to add to the sample
                            lSampleFromDest = iArrTempFile.GetUpperBound(0) + 1 'First Sample in a ReDim Preserve from the end
                            iBytesReadForSecs = iArrS.GetUpperBound(0) + 1
                            ReDim Preserve iArrTempFile(lSampleFromDest + iBytesReadForSecs - 1)
                            System.Array.ConstrainedCopy(iArrS, 0, iArrTempFile, lSampleFromDest, iBytesReadForSecs)
                        Else
                            iArrTempFile = _NCTTransform.DuplicateArray(iArrS)
                        End If
                        ' lTempSamples counts the frames held in the tail buffer.
                        lTempSamples = (UBound(iArrTempFile) + 1) / iDestChannels

                    Else    '# We are writing directly to the file
                        ' Direct writes advance the running TotalSamples and Length;
                        ' CloseAudioFile later replaces both with the library's own figures.
                        If Not tyDestination.NCTFile Is Nothing Then
                            tyDestination.NCTFile.WriteFile(iArrS)
                        End If
                        ' Recounted from the chunk as written, after amplifying and mixing.
                        lSamplesRead = (UBound(iArrS) + 1) / iDestChannels
                        tyDestination.TotalSamples += lSamplesRead
                        .Length += TimeSpan.FromSeconds(lSamplesRead / tyDestination.AudioFormat.SampleRate)
                    End If

                End If

            Loop

            ' After a completed pass, the held tail becomes the new held-back audio for the next
            ' AddFile or FinishDestAudioFile. Earlier held-back audio not yet mixed, as with a
            ' source shorter than the held part, is appended after the tail so it still reaches
            ' the file. Exceptions here are discarded.
            If cancelled = False Then
                ' Only append if file has not been cancelled
                Try
                    If lTempSamples > 0 AndAlso iArrTempFile Is Nothing = False AndAlso UBound(iArrTempFile) >= 0 Then
                        If lRetainedSamples > 0 Then
                            ' mix sample from dest file if not adding
                            lSampleFromDest = iArrTempFile.GetUpperBound(0) + 1 'First Sample in a ReDim Preserve from the end
                            iBytesReadForSecs = iArrRetained.GetUpperBound(0) + 1
                            ReDim Preserve iArrTempFile(lSampleFromDest + iBytesReadForSecs - 1)
                            System.Array.ConstrainedCopy(iArrRetained, 0, iArrTempFile, lSampleFromDest, iBytesReadForSecs)
                        End If
                        iArrRetained = _NCTTransform.DuplicateArray(iArrTempFile)
                        lRetainedSamples = (iArrRetained.GetUpperBound(0) + 1) / iDestChannels
                    End If
                Catch ex As Exception
                End Try

            End If
        End With
' Cancellation jumps here. The closing Add events are raised only for a completed pass, and the
' result is set to either Cancelled or OK.
GetOutOfHere:
        If cancelled = False Then
            RaiseEvent AddAudioProgressEvent(100, cancelled)
            RaiseEvent AddAudioEndEvent()
        End If
        iArrS = Nothing
        iArrBytes = Nothing
        If cancelled Then
            Me._LastErrorCode = CopyResultEnum.Cancelled
        Else
            Me._LastErrorCode = CopyResultEnum.OK
        End If
        sMsg = "Finish AddFromFile:" & Me._LastErrorCode.ToString
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

        Return Me._LastErrorCode

    End Function 'AddFromFile


    'This adds a whole file to a dest file

    Public Function AddFile(filename As String) As CopyResultEnum
        ' −1 second start and end select the whole source, and nothing is held back.
        Return AddFile(filename, TimeSpan.FromSeconds(-1), TimeSpan.FromSeconds(-1), TimeSpan.Zero)
    End Function

    Public Function AddFile(filename As String, retainLastSecs As TimeSpan) As CopyResultEnum
        ' Whole source, but its last retainLastSecs are held back to mix into the next added
        ' source.
        Return AddFile(filename, TimeSpan.FromSeconds(-1), TimeSpan.FromSeconds(-1), retainLastSecs)
    End Function

    ''' <summary>
    ''' Opens the source, appends it through AddFromFile and closes it; the destination must already
    ''' be open. Any nonzero code from opening becomes OpenSourceFileFail, and AddFromFile's code is
    ''' returned unchanged.
    ''' </summary>
    Public Function AddFile(ByVal filename As String, startTime As TimeSpan, endTime As TimeSpan, retainLastSecs As TimeSpan) As CopyResultEnum
        Dim sMsg As String = "Start AddFile"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)
        Dim tySource As New CopyFile
        Dim l As CopyResultEnum

        If Not ___BRGeneral.CheckFileExists(filename) Then
            Me._LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMsg = "Finish AddFile (SourceFile does not exist):" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode
        End If
        If tyDestination.NCTFile Is Nothing Then
            sMsg = "AddFile: NCTFile is nothing"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

            Me._LastErrorCode = CopyResultEnum.InvalidDestFile
            Return Me._LastErrorCode
        End If
        sMsg = "AddFile: calling OpenAudioFileRead"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        l = OpenAudioFileRead(filename, tySource)
        If l <> 0 Then
            Me._LastErrorCode = CopyResultEnum.OpenSourceFileFail
            sMsg = "Finish AddFile:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode
        End If
        ' The field is written directly, so no property notification is raised, and it is not
        ' cleared when AddFromFile fails.
        Me._CurrentSourceFilename = filename
        sMsg = "AddFile: calling AddFromFile"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        l = AddFromFile(tySource, startTime, endTime, retainLastSecs, False)
        If l <> 0 Then
            CloseAudioFile(tySource)
            Me._LastErrorCode = l
            sMsg = "Finish AddFile:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode
        End If
        CloseAudioFile(tySource)
        Me._CurrentSourceFilename = ""
        Me._LastErrorCode = CopyResultEnum.OK
        sMsg = "Finish AddFile:" & Me._LastErrorCode.ToString
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

        Return Me._LastErrorCode                                                    ' return ok
    End Function 'AddFile

    ''' <summary>
    ''' Writes caller-supplied interleaved values straight to the destination, with no normalising,
    ''' auto-top or held-back mixing, and advances the length by values / channels frames; e.g.
    ''' 88200 stereo values at 44100 Hz add one second. A cancel from the Start event writes
    ''' nothing; a cancel from the progress event comes after the write.
    ''' </summary>
    Public Function AddSamples(samplesArray() As Short) As CopyResultEnum
        Dim iSamplesToAdd As Integer
        Dim bCancelled As Boolean

        With tyDestination
            If .NCTFile Is Nothing Then
                Return CopyResultEnum.InvalidDestFile
            End If
            bCancelled = False
            RaiseEvent AddAudioStartEvent(bCancelled)
            If bCancelled Then
                Return CopyResultEnum.Cancelled
            End If
            .NCTFile.WriteFile(samplesArray)
            iSamplesToAdd = (UBound(samplesArray) + 1) / .AudioFormat.Channels
            tyDestination.TotalSamples += iSamplesToAdd
            .Length += TimeSpan.FromSeconds(iSamplesToAdd / .AudioFormat.SampleRate)
            RaiseEvent AddAudioProgressEvent(100, bCancelled)
            If bCancelled Then
                Return CopyResultEnum.Cancelled
            End If
            RaiseEvent AddAudioEndEvent()
            Return CopyResultEnum.OK
        End With
    End Function 'AddSamples

    ''' <summary>
    ''' Writes any held-back tail unmixed, then closes the destination. Closing refreshes
    ''' TotalSamples and Length from the file, so DestinationLength stays readable afterwards.
    ''' </summary>
    Public Sub FinishDestAudioFile()

        If lRetainedSamples > 0 Then
            If Not tyDestination.NCTFile Is Nothing Then tyDestination.NCTFile.WriteFile(iArrRetained)
            iArrRetained = Nothing
            lRetainedSamples = 0
        End If
        CloseAudioFile(tyDestination)
        Me.CurrentDestinationFilename = ""
    End Sub
    ''' <summary>
    ''' The name is copied first because FinishDestAudioFile clears it. A Nothing or empty name
    ''' means there is no destination to abandon. Delete errors are discarded.
    ''' </summary>
    Public Sub AbandonDestAudioFile()
        Dim sFilename As String
        If _CurrentDestinationFilename = "" = False Then
            sFilename = _CurrentDestinationFilename
            Me.FinishDestAudioFile()
            If ___BRGeneral.CheckFileExists(sFilename) Then
                Try
                    GeneralEx.DFSDelete(sFilename)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
#End Region
#Region "Read fun for copyAudioFileNct"

    ''' <summary>
    ''' Converts a source that needs Media Foundation into a temporary 16-bit WAV at the given rate
    ''' and channel count, polling the converter until it reports error, converted or closed.
    ''' Returns the temp path on success and an empty string on any failure or cancel; the caller
    ''' deletes the temp file.
    ''' </summary>
    Private Function ConvertMFFileToWAV(SourceFile As String, sampleRate As Integer, numberChannels As Integer, silentMode As Boolean) As String
        Dim bCancelled As Boolean
        Dim sDestFile As BRAudio5_API.enAACConvertorState
        Dim lAACHand As Short                   'Hand for AAC File

        Dim rProgress As Double
        Dim sMsg As String
        Dim bResult As BRAudio5_API.enAACConvertorErrors

        ' Create the convertor
        ___BRDebug.EnterMethod2(DebugMode.Normal, String.Format("Source File '{0}'", If(SourceFile, "")), "ConvertMFFileToWAV")
        sMsg = String.Format("sampleRate: {0}, numberChannels:{1}", sampleRate, numberChannels)
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        Try
            sMsg = "Creating convertor"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
            lAACHand = BRAudio5_API.CreateConvertor()

            ' A handle of zero or less means no converter was created.
            If lAACHand <= 0 Then
                If Not silentMode Then MsgBox("The file '" & SourceFile & "' cannot be converted because the audio file converter couldn't open a connection to the Media Foundation Services", MsgBoxStyle.Exclamation)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to open connection to the Media Foundation Services")
                Return ""

            End If
        Catch ex As Exception
            ___BRDebug.ReportError("opening a Media Foundation Convertor", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Exception")
            Return ""

        End Try

        Dim tempfile As String = ___BRGeneral.GetTempFilename("wav")

        sMsg = "Pre-Converting file '" & System.IO.Path.GetFileName(SourceFile)
        ' Only this Start event can cancel the conversion. The progress events below pass the
        ' literal False for the ByRef flag, so a handler's change is not seen.
        RaiseEvent ScanAudioStartEvent(bCancelled)
        If bCancelled Then
            BRAudio5_API.CloseConvertor(lAACHand)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Cancelled")
            Return ""
        End If
        sMsg = "calling BRAUD5_ConvertFile"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        bResult = BRAudio5_API.ConvertFile(lAACHand, SourceFile, tempfile, BRAudio5_API.enAAcConvertorFileFormats.cffcWaveFile, sampleRate, 16, CShort(numberChannels))
        sMsg = String.Format("convertFile return code '{0}'", bResult.ToString)
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        ' Any result other than BR_NO_ERROR ends the conversion with the same message, whatever
        ' its code.
        If bResult <> BRAudio5_API.enAACConvertorErrors.BR_NO_ERROR Then
            Select Case bResult
                Case BRAudio5_API.enAACConvertorErrors.BR_IO_ERROR
                Case BRAudio5_API.enAACConvertorErrors.BR_UNKNOWN_ERROR
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_CHANNELS
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_SAMPLERATE
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_FREQUENCY
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_FORMAT
                Case BRAudio5_API.enAACConvertorErrors.BR_INVALID_CONVERTOR
                Case BRAudio5_API.enAACConvertorErrors.BR_NO_CONVERTORS_AVAILABLE
            End Select
            If Not silentMode Then MsgBox("The file '" & SourceFile & "' cannot be imported because it could not be converted to a temporary WAV file '" & tempfile & "'", MsgBoxStyle.Exclamation)
            BRAudio5_API.CloseConvertor(lAACHand)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "cannot be imported because it could not be converted to a temporary WAV file (1)")
            Return ""

        End If
        sMsg = "Starting process loop"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        ' States other than converting and the three final ones skip the progress report and poll
        ' again.
        Do
            BRAudio5_API.GetState(lAACHand, sDestFile)
            Select Case sDestFile

                Case BRAudio5_API.enAACConvertorState.acsConverting      'Keep going
                Case BRAudio5_API.enAACConvertorState.acsError, BRAudio5_API.enAACConvertorState.acsConverted, BRAudio5_API.enAACConvertorState.acsClosed
                    Exit Do       'Finished

                Case Else
                    Continue Do
            End Select
            BRAudio5_API.GetProgress(lAACHand, rProgress)
            RaiseEvent ScanAudioProgressEvent(ToRange(rProgress, 0, 100), False)
        Loop

        sMsg = "Conversion loop completed."
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)


        RaiseEvent ScanAudioEndEvent()

        ' acsConverted and acsClosed both count as success; only acsError fails here.
        If sDestFile = BRAudio5_API.enAACConvertorState.acsError Then       'Error
            If Not silentMode Then MsgBox("The file '" & SourceFile & "' cannot be imported because it could not be converted to a temporary WAV file '" & tempfile & "'", MsgBoxStyle.Exclamation)
            BRAudio5_API.CloseConvertor(lAACHand)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "cannot be imported because it could not be converted to a temporary WAV file (2)")
            Return ""
        End If

        sMsg = "Closing Convertor"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        BRAudio5_API.CloseConvertor(lAACHand)
        lAACHand = 0
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning " & tempfile)
        Return tempfile
    End Function

#End Region

    ''' <summary>
    ''' Copies one source file, or a time range of it, to a new destination, optionally in another
    ''' format and with tags. Sources needing Media Foundation are first converted to a temporary
    ''' WAV, gaps in the destination format are filled from the source, and then CreateDstFile and
    ''' AddFromFile do the work. The caller's params and its DestinationFormat object are filled in
    ''' place.
    ''' </summary>
    Public Function CopyAudioFile(sourceFilename As String, destFilename As String, Optional params As CopyAudioFileParams = Nothing, Optional silentMode As Boolean = False) As CopyResultEnum

        Dim iRetCode As CopyResultEnum
        Dim tySource As New CopyFile
        Dim l As CopyResultEnum
        Dim sMsg As String = "Start CopyAudioFile"      'initialise for error 
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)

        If Not ___BRGeneral.CheckFileExists(sourceFilename) Then
            Me._LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMsg = "Finish CopyAudioFile:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode

        End If


        ' Defaults: whole file, source format, no tags and Normal attributes.
        If params Is Nothing Then
            params = New CopyAudioFileParams()
        End If

        With params
            Dim convertedFile = ""


            ' A WMA destination is refused before any file is opened.
            If params.DestinationFormat IsNot Nothing AndAlso params.DestinationFormat.FormatType = AudioFormat.FormatTypeEnum.Wma Then
                'WMA Formats are not supported by the Multimedia_5 classes. Use the WMA Destination Format Parameters with CCopyAudioFile
                Me._LastErrorCode = CopyResultEnum.InvalidDestinationFormat
                sMsg = "Exit CopyAudioFile, WMA not supported:" & Me._LastErrorCode.ToString
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return Me._LastErrorCode

            End If

            sMsg = "CopyAudioFile: About to call OpenAudioFileRead"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

            Dim sourceFile = sourceFilename
            ' The converter gets the destination's rate and channels, or those of a new
            ' AudioFormat when none was given.
            If MultimediaApi.DoesAudioFileNeedMfConversion(sourceFilename) Then
                Dim convertFormat = .DestinationFormat

                If convertFormat Is Nothing Then convertFormat = New AudioFormat()

                convertedFile = ConvertMFFileToWAV(sourceFilename, convertFormat.SampleRate, convertFormat.Channels, silentMode)

                sMsg = String.Format("ConvertFMFile returned: '{0}'", If(convertedFile, ""))
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

                If convertedFile = "" Then
                    Me._LastErrorCode = CopyResultEnum.InvalidSourceFile
                    ___BRDebug.ExitMethod(DebugMode.Warning, "Media foundation failed to process source file")
                    Return Me._LastErrorCode
                End If

                sourceFile = convertedFile

                ' With no destination format, the original file's type is kept, read from its
                ' extension because the source is now a WAV. MP3 without a bit rate gets 256.
                If .DestinationFormat Is Nothing Then
                    'asked to preserve the source format type
                    Dim originalFormat = AudioFormat.GetAudioFormatTypeFromFileExtension(sourceFilename)         'keep this here, because we are going to replace 
                    .DestinationFormat = New AudioFormat(originalFormat, convertFormat.SampleRate, convertFormat.Channels)
                    If originalFormat = AudioFormat.FormatTypeEnum.Mp3 And .DestinationFormat.BitRate = 0 Then
                        .DestinationFormat.BitRate = 256
                    End If
                End If
            End If

            l = OpenAudioFileRead(sourceFile, tySource)
            If l <> 0 Then
                Me._LastErrorCode = CopyResultEnum.OpenSourceFileFail
                DeleteTempFile(convertedFile)
                sMsg = "Finish CopyAudioFile:" & Me._LastErrorCode.ToString
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return Me._LastErrorCode
            End If

            ' The original name is recorded, not the temp WAV, so tags are later read from the
            ' original file.
            Me._CurrentSourceFilename = sourceFilename
            ' Without a destination format, the source format is copied through GetCopy, so the
            ' filling below does not touch the source's own object.
            If .DestinationFormat Is Nothing Then
                .DestinationFormat = tySource.AudioFormat.GetCopy()
                ' A WMA source copied without a destination format is refused after the source is
                ' closed.
                If .DestinationFormat.FormatType = AudioFormat.FormatTypeEnum.Wma Then
                    'WMA cannot be copied using this class. Use the WMA Destination Format Parameters with CCopyAudioFile
                    Me._LastErrorCode = CopyResultEnum.InvalidDestinationFormat
                    CloseAudioFile(tySource)
                    Me._CurrentSourceFilename = ""
                    sMsg = "Finish CopyAudioFile : WMA to WMA Copy not supported"
                    ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                    Return Me._LastErrorCode
                End If
            End If
            ' Zero or negative channels or rate, a missing WAV format tag, or a zero bit rate for
            ' other types are taken from the source.
            With .DestinationFormat
                If .Channels <= 0 Then
                    .Channels = tySource.AudioFormat.Channels
                End If
                If .SampleRate <= 0 Then
                    .SampleRate = tySource.AudioFormat.SampleRate
                End If
                If .FormatType = AudioFormat.FormatTypeEnum.Wav Then
                    If .WavFormatTag <= 0 Then
                        .WavFormatTag = tySource.AudioFormat.WavFormatTag
                    End If
                Else
                    If .BitRate = 0 Then
                        .BitRate = tySource.AudioFormat.BitRate
                    End If
                End If
            End With

            sMsg = "CopyAudioFile : Creating dest file"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
            ' Only the two fields CreateDstFile needs are passed on.
            Dim createDestParams As New CreateDestFileParams
            createDestParams.DestinationFormat = .DestinationFormat
            createDestParams.DestFileAttributes = .DestFileAttributes
            iRetCode = CreateDstFile(destFilename, createDestParams, tyDestination, silentMode)
            If iRetCode <> 0 Then
                CloseAudioFile(tySource)
                Me._CurrentSourceFilename = ""
                Me._LastErrorCode = iRetCode
                DeleteTempFile(convertedFile)
                sMsg = "Finish CopyAudioFile : Error creating dest file"
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return Me._LastErrorCode
            End If

            sMsg = "CopyAudioFile : About to call AddFromFile"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
            ' Whole-range copy with nothing held back; start and end use the same −1 s sentinels
            ' as AddFile.
            iRetCode = AddFromFile(tySource, .StartTime, .EndTime, TimeSpan.Zero, False)
            If iRetCode <> 0 Then

                CloseAudioFile(tySource)
                Me._CurrentSourceFilename = ""
                ' tyDestination will be closed and incomplete file deleted
                Me.AbandonDestAudioFile()
                Me.CurrentDestinationFilename = ""
                Me._LastErrorCode = iRetCode
                DeleteTempFile(convertedFile)
                sMsg = "Finish CopyAudioFile:AddFromFile failed:" & Me._LastErrorCode.ToString
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return Me._LastErrorCode
            End If


            ' Tags are copied only after both files are closed, and tag errors are ignored.
            CloseAudioFile(tySource)
            CloseAudioFile(tyDestination)
            If .CopyTags Then
                Try
                    Dim tagReader = New AudioInformation2()
                    tagReader.GetAudioInformation(Me._CurrentSourceFilename)

                    tagReader.SetAudioInformation(Me._CurrentDestinationFilename)
                Catch ex As Exception
                End Try
            End If
            Me.CurrentSourceFilename = ""
            Me.CurrentDestinationFilename = ""
            ' The temp WAV from conversion is deleted here and on each failure after it was made.
            DeleteTempFile(convertedFile)
            Me._LastErrorCode = CopyResultEnum.OK
            sMsg = "Finish CopyAudioFile:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode                                                    ' return ok
        End With

    End Function 'CopyAudioFile 
    Private Sub DeleteTempFile(ByVal path As String)
        ' "> """ means a non-empty name.
        If path > "" Then
            ' Failures are reported through ReportError in silent mode and not raised.
            Try
                GeneralEx.DFSDelete(path)
            Catch ex As Exception
                ___BRDebug.ReportError("removing the Media Foundation temporary file '" & path & "'", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This returns InvalidSourceFile when the file is missing or its format cannot be read; NCTFile
    ''' then stays Nothing.
    ''' </summary>
    Private Function OpenAudioFileRead(filename As String, ByRef tyFile As CopyFile) As Integer

        Dim sMsg As String = "Start OpenAudioFileRead"      'initialise for error 
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)

        If Not ___BRGeneral.CheckFileExists(filename) Then
            Return CopyResultEnum.InvalidSourceFile
        End If
        ' From here on, runtime errors do not throw; Err is checked after each library call
        ' instead. A failed open returns Err.Number, which callers treat like any other nonzero
        ' code.
        On Error Resume Next

        tyFile.AudioFormat = AudioFormat.ReadFromAudioFile(filename)
        If tyFile.AudioFormat Is Nothing Then
            sMsg = "Finish OpenAudioFileRead:ReadFromAudioFile failed:" & Err.Description
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return CopyResultEnum.InvalidSourceFile
        End If

        tyFile.NCTFile = New AudioFile2
        tyFile.NCTFile.OpenFile(filename, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
        If Err.Number Then
            tyFile.NCTFile = Nothing
            sMsg = "Finish OpenAudioFileRead:OPenFile failed:" & Err.Description
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Err.Number
        End If
        ' Duration is read as milliseconds, and nSamples becomes TotalSamples, which AddFromFile
        ' uses as the end frame.
        tyFile.Length = TimeSpan.FromMilliseconds(tyFile.NCTFile.Duration)
        tyFile.TotalSamples = tyFile.NCTFile.nSamples
        On Error GoTo 0
        sMsg = "Finish OpenAudioFileRead"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

        Return 0
    End Function

    ''' <summary>
    ''' Deletes any existing file with that name, configures a new library file for the
    ''' destination's format type, creates the file and resets the running length.
    ''' DestFileAttributes and SilentMode are ByRef but only read.
    ''' </summary>
    Private Function OpenDstAudioFile(filename As String, ByRef destinationFile As CopyFile, ByRef DestFileAttributes As IO.FileAttributes, ByRef SilentMode As Boolean) As CopyResultEnum

        'the audio format for the destination file is expected to be filled in with the destination format before this method is called.
        Dim FmtType As PSqAUDIOFILE2Lib.FormatTypeConstants

        Dim sMsg As String = "Start OpenDstAudioFile"     'initialise for error 
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)

        ' A length of zero or more means the file exists; a failed delete stops here with
        ' DelExistingDestFileFail.
        If ___BRGeneral.GetFileLength(filename) >= 0 Then              ' file exists
            Try
                GeneralEx.DFSDelete(filename)
            Catch ex As Exception
                ___BRDebug.ReportError("deleting the destination file" & filename, ex, SilentMode)
                ___BRDebug.ExitMethod("Failed")
                Return CopyResultEnum.DelExistingDestFileFail
            End Try
        End If

        ' WMA is refused here too, after any existing file has already been deleted.
        If destinationFile.AudioFormat.FormatType = AudioFormat.FormatTypeEnum.Wma Then     'we do - cancel
            'WMA Formats are not supported by the Multimedia_5 classes. Use the WMA Destination Format Parameters with CCopyAudioFile
            sMsg = "Finish OpenDstAudioFile:WMA File not supported"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return CopyResultEnum.OpenDestFileFail
        End If
        destinationFile.NCTFile = New AudioFile2
        If destinationFile.NCTFile Is Nothing Then
            sMsg = "OpenDstAudioFile Error (" & Err.Description & ") NCTFile is nothing"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
        Else
            sMsg = "OpenDstAudioFile : NCTFile created"
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
        End If
        ' Format types without a case leave FmtType at its default value.
        Select Case destinationFile.AudioFormat.FormatType
            Case AudioFormat.FormatTypeEnum.Wav
                FmtType = PSqAUDIOFILE2Lib.FormatTypeConstants.WAV
                ' IMA ADPCM is set up from a temporary sample file in that format, which is
                ' created and then deleted. Other WAV tags use plain PCM with the format's bits
                ' per sample.
                If destinationFile.AudioFormat.WavFormatTag = AudioFormat.WavFormatTagsEnum.IMA_ADPCM Then
                    'IMA_ADPCM and GSM610 may work differently with the 2D NCT SetFormatPcm.
                    Dim sTempFile As String = ___BRGeneral.GetTempFilename("WAV")
                    If Not Multimedia5Shared.CreateAudioFile(sTempFile, destinationFile.AudioFormat, SilentMode) Then
                        destinationFile.NCTFile = Nothing
                        Return CopyResultEnum.OpenDestFileFail
                    End If
                    destinationFile.NCTFile.SetFormatLikeSample(sTempFile)
                    Try
                        GeneralEx.DFSDelete(sTempFile)
                    Catch ex As Exception
                        'That didn't work 
                    End Try
                Else
                    destinationFile.NCTFile.SetFormatPCM(destinationFile.AudioFormat.SampleRate, destinationFile.AudioFormat.Channels, destinationFile.AudioFormat.BitsPerSample)
                End If
            Case AudioFormat.FormatTypeEnum.Mp2
                FmtType = PSqAUDIOFILE2Lib.FormatTypeConstants.MP2
                destinationFile.NCTFile.SetFormatMP2(destinationFile.AudioFormat.SampleRate, destinationFile.AudioFormat.BitRate, destinationFile.AudioFormat.Channels)
            Case AudioFormat.FormatTypeEnum.Mp3

                Dim blreFile As AudioFile2LameEnc

                'LameEnc format uses the LameEnc library for conversion to Mp3 which is better
                FmtType = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3
                ' MP3 bit rate, channels and rate are passed by casting the format's numbers to
                ' the library's enum types.
                blreFile = New AudioFile2LameEnc()
                With blreFile
                    .Bitrate = CType(destinationFile.AudioFormat.BitRate, PSqAUDIOFILE2Lib.BitrateConstants)
                    .Channels = CType(destinationFile.AudioFormat.Channels, PSqAUDIOFILE2Lib.ChannelsConstants)
                    .Frequency = CType(destinationFile.AudioFormat.SampleRate, PSqAUDIOFILE2Lib.FrequencyConstants)
                End With
                destinationFile.NCTFile.SetFormatMP3Ex(blreFile)
                blreFile = Nothing

            Case AudioFormat.FormatTypeEnum.Ogg
                FmtType = PSqAUDIOFILE2Lib.FormatTypeConstants.OGG
                destinationFile.NCTFile.SetFormatOggVorbis(destinationFile.AudioFormat.SampleRate, destinationFile.AudioFormat.Channels, destinationFile.AudioFormat.BitRate, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, -1)
        End Select
        ' The array format is set both before and after CreateFile.
        destinationFile.NCTFile.SetFormatArray(destinationFile.AudioFormat.SampleRate, destinationFile.AudioFormat.Channels)

        sMsg = "OpenDstAudioFile:About to create file:" & filename
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)

        Try
            destinationFile.NCTFile.CreateFile(filename, FmtType)
            ' A creation failure shows up either as a nonzero LastErrorNum or as an exception;
            ' both leave NCTFile Nothing and return OpenDestFileFail.
            If destinationFile.NCTFile.LastErrorNum Then
                sMsg = "Finish OpenDstAudioFile:Create NCT File error: lasterrornum:(" & destinationFile.NCTFile.LastErrorNum & ") err.description:(" & Err.Description & ")"
                destinationFile.NCTFile = Nothing
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return CopyResultEnum.OpenDestFileFail
            End If
        Catch ex As Exception
            destinationFile.NCTFile = Nothing
            ___BRDebug.ReportError("creating a file", ex, SilentMode)
            ___BRDebug.ExitMethod("Failed to create file")
            Return CopyResultEnum.OpenDestFileFail
        End Try


        sMsg = "About to SetFormatArray (2)"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
        destinationFile.NCTFile.SetFormatArray(destinationFile.AudioFormat.SampleRate, destinationFile.AudioFormat.Channels)
        sMsg = "Have set SetFormatArray (2)"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
        ' Running totals start at zero; AddFromFile and AddSamples add to them.
        destinationFile.Length = TimeSpan.Zero
        destinationFile.TotalSamples = 0
        sMsg = "About to set file attributes"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.None)
        ' Attributes are applied only when they are not Normal, and failures are ignored.
        If DestFileAttributes <> IO.FileAttributes.Normal Then
            Try
                File.SetAttributes(filename, DestFileAttributes)
            Catch ex As Exception
            End Try
        End If
        sMsg = "Finish OpenDstAudioFile"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)
        Return CopyResultEnum.OK
    End Function  'OpenDstAudioFile

    ''' <summary>
    ''' Refreshes Length and TotalSamples from the open file before closing, then clears NCTFile, so
    ''' calling it on a closed file does nothing.
    ''' </summary>
    Private Sub CloseAudioFile(ByRef tyFile As CopyFile)

        Dim sMsg As String = "Start CloseAudioFile"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)
        If tyFile.NCTFile Is Nothing = False Then ' it's open
            tyFile.Length = TimeSpan.FromMilliseconds(tyFile.NCTFile.Duration)
            tyFile.TotalSamples = tyFile.NCTFile.nSamples
            tyFile.NCTFile.CloseFile()
            tyFile.NCTFile = Nothing
        End If
        sMsg = "Finish CloseAudioFile"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' −1 second means scan back from the end of the file.
    ''' </summary>
    Public Function AutoFindExtro(filename As String, extroThresholdPerc As Single, ByRef returnExtroPosition As TimeSpan) As CopyResultEnum
        Return AutoFindExtro(filename, TimeSpan.FromSeconds(-1), extroThresholdPerc, returnExtroPosition)
    End Function

    ''' <summary>
    ''' Finds where audible audio ends. It reads backwards from the end, or from findBackwardsFrom
    ''' capped at the length, in ten-second blocks, and trims each block's quiet tail with TrimRight
    ''' at the threshold. It stops at the first block with audio left. returnExtroPosition stays −1
    ''' s when nothing is found, and the result is still OK.
    ''' </summary>
    Public Function AutoFindExtro(filename As String, findBackwardsFrom As TimeSpan, extroThresholdPerc As Single, ByRef returnExtroPosition As TimeSpan) As CopyResultEnum
        Dim iRetCode As CopyResultEnum
        Dim tySource As New CopyFile
        Dim rInPlayLengthSecs As TimeSpan
        Dim l As Integer
        Dim lReadCount As Integer
        Dim lSrcCount As Integer
        Dim lLenToRead As Integer
        Dim lTrimmedLength As Integer
        Dim iArrS() As Short
        Dim iChannels As Short
        Dim lLastPercentComplete As Short = -1
        Dim iPercentComplete As Short
        Dim cancelled As Boolean = False
        Dim iLenForOneSec As Integer
        Dim lTotalRead As Integer
        Dim lLenToStartOfRead As Integer
        Dim sMsg As String

        sMsg = "Start AutoFindExtro"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)
        returnExtroPosition = TimeSpan.FromSeconds(-1)
        If Not ___BRGeneral.CheckFileExists(filename) Then
            Me._LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMsg = "Finish AutoFindExtro:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode

        End If
        ' Any nonzero open code becomes OpenSourceFileFail.
        iRetCode = OpenAudioFileRead(filename, tySource)
        If iRetCode <> 0 Then
            Me._LastErrorCode = CopyResultEnum.OpenSourceFileFail
            sMsg = "Finish AutoFindExtro:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode
        End If
        If tySource.NCTFile Is Nothing Then
            Me._LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMsg = "Finish AutoFindExtro:" & Me._LastErrorCode.ToString
            ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return Me._LastErrorCode
        End If
        With tySource.AudioFormat

            rInPlayLengthSecs = TimeSpan.Zero
            l = 0
            ' A negative findBackwardsFrom, such as the −1 s default, scans the whole file.
            If findBackwardsFrom < TimeSpan.Zero Then
                rInPlayLengthSecs = tySource.Length
                lSrcCount = tySource.TotalSamples
            Else
                rInPlayLengthSecs = ModGeneral.Min(findBackwardsFrom, tySource.Length)
                lSrcCount = CInt(rInPlayLengthSecs.TotalSeconds * tySource.AudioFormat.SampleRate)
            End If
            If l > lSrcCount Then
                Me._LastErrorCode = CopyResultEnum.StartLaterThanEnd
                sMsg = "Finish AutoFindExtro:" & Me._LastErrorCode.ToString
                ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

                Return Me._LastErrorCode
            End If
            lLenToRead = lSrcCount - l
            iChannels = .Channels
        End With

        ' set up the NCT transform
        With _NCTTransform
            ' Transform set to the source format because TrimRight works on raw source blocks.
            .ArrayChannels = tySource.AudioFormat.Channels
            .ArrayFrequency = tySource.AudioFormat.SampleRate
        End With

        ' read and scan the source sample
        RaiseEvent ScanAudioStartEvent(cancelled)
        If cancelled Then
            GoTo GetOutOfHere
        End If
        lReadCount = 0
        lLastPercentComplete = -1
        lTotalRead = lSrcCount
        Do While lReadCount < lLenToRead
            iPercentComplete = ToRange(100 * (lReadCount / lLenToRead), 0, 100)
            If iPercentComplete <> lLastPercentComplete Then
                RaiseEvent ScanAudioProgressEvent(iPercentComplete, cancelled)
                If cancelled Then
                    GoTo GetOutOfHere
                End If
                lLastPercentComplete = iPercentComplete
            End If
            ' Ten seconds of frames per block despite the variable name; the last block is
            ' shortened to what remains.
            iLenForOneSec = tySource.AudioFormat.SampleRate * 10
            If lReadCount + iLenForOneSec > lLenToRead Then
                iLenForOneSec = lLenToRead - lReadCount
            End If
            If iLenForOneSec <= 0 Then Exit Do
            ' lTotalRead walks back from the scan end, so each read starts one block earlier; Max
            ' keeps the seek position at 0 or above.
            lTotalRead -= iLenForOneSec
            tySource.NCTFile.SeekFile(ModGeneral.Max(lTotalRead, 0), PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)
            iArrS = tySource.NCTFile.ReadFile(iLenForOneSec)
            ' An empty or single-value block ends the scan.
            If UBound(iArrS) <= 0 Then Exit Do
            lTrimmedLength = ((UBound(iArrS) + 1) / iChannels)
            lReadCount += lTrimmedLength
            _NCTTransform.TrimRight(iArrS, _NCTTransform.PercentToDB(extroThresholdPerc), 0)
            If UBound(iArrS) > 0 Then
                'Found the end of the audio above the threshold
                lTrimmedLength = ((UBound(iArrS) + 1) / iChannels)
                ' Position counted from the start. E.g. 100 s at 44100 Hz is 4410000 frames; with
                ' a first block of 441000 frames and 300000 left after trimming, 4410000 − 441000
                ' + 300000 = 4269000 frames, about 96.8 s.
                lLenToStartOfRead = lLenToRead - lReadCount + lTrimmedLength
                returnExtroPosition = TimeSpan.FromSeconds(lLenToStartOfRead / tySource.AudioFormat.SampleRate)
                Exit Do

            End If
        Loop
        RaiseEvent ScanAudioProgressEvent(100, cancelled)
        RaiseEvent ScanAudioEndEvent()
GetOutOfHere:
        iArrS = Nothing
        ' The source is closed on every exit, including cancellation.
        CloseAudioFile(tySource)
        If cancelled Then        'cancelled
            Me._LastErrorCode = CopyResultEnum.Cancelled
        Else
            Me._LastErrorCode = CopyResultEnum.OK
        End If
        sMsg = "Finish AutoFindExtro:" & Me._LastErrorCode.ToString
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)

        Return Me._LastErrorCode
    End Function

    ''' <summary>
    ''' Defaults: Peak mode and MixVolume 75. Normalise and AutoTop stay off, and their percentages
    ''' stay 0 until set.
    ''' </summary>
    Public Sub New()
        Dim sMsg As String = "Start CCopyAudioFileNCT:New"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Indent)
        _MixVolume = DEFMIXVOLUME
        _NormalisationMode = NormaliseModeEnum.Peak

        _NCTTransform = New AudioTransform2
        With _NCTTransform
            'Like the silent start bug (July 2009) in the player, the AmplitudeLeft value can be garbage for a while before it is correctly initialised
            'Therefore we always set it after configuring the object.
            .SmoothTime = 0
            .SmoothLeftEnabled = False
            .SmoothRightEnabled = False
        End With
        ' Created with no settings; AddFromFile configures it on each call.
        _NCTCompress = New AudioCompress2
        With _NCTCompress
        End With
        sMsg = "Finish CCopyAudioFileNCT:New"
        ___BRDebug.Append(sMsg, DebugMode.Normal, DebugIndent.Outdent)
    End Sub


    ''' <summary>
    ''' Cancelled has no case of its own, so it is described as "Unknown problem, the code was -14".
    ''' </summary>
    Public Function GetLastErrorDescription() As String
        Dim sDescription As String
        Select Case Me._LastErrorCode
            Case CopyResultEnum.OK
                sDescription = "No problem"
            Case CopyResultEnum.InvalidSourceFile
                sDescription = "The source file was invalid"
            Case CopyResultEnum.InvalidDestFile
                sDescription = "The destination file was invalid"
            Case CopyResultEnum.InvalidSamplerate
                sDescription = "The sample rate was invalid"
            Case CopyResultEnum.InvalidChannels
                sDescription = "The number of channels was invalid"
            Case CopyResultEnum.OpenSourceFileFail
                sDescription = "The source file could not be opened"
            Case CopyResultEnum.InvalidStartTime
                sDescription = "The Start Position in the source file was invalid"
            Case CopyResultEnum.InvalidEndTime
                sDescription = "The End Position in the source file was invalid"
            Case CopyResultEnum.StartLaterThanEnd
                sDescription = "The Start Position was after the End Position"
            Case CopyResultEnum.InitCompressionFail
                sDescription = "SmoothCompress could not load"
            Case CopyResultEnum.OpenDestFileFail
                sDescription = "The destination file could not be created"
            Case CopyResultEnum.DelExistingDestFileFail
                sDescription = "The existing destination file could not be deleted"
            Case CopyResultEnum.NoDestFileFormat
                sDescription = "No Destination Audio Format was supplied"
            Case CopyResultEnum.InvalidDestinationFormat
                sDescription = "The Destination Audio Format Type was invalid"
            Case CopyResultEnum.InvalidRetainTime
                sDescription = "The amount of audio to retain was invalid"
            Case Else
                sDescription = "Unknown problem, the code was " & CInt(Me._LastErrorCode)
        End Select
        Return sDescription
    End Function
    ''' <summary>
    ''' Notifications fire only through the private setter; code that writes the field directly
    ''' raises none.
    ''' </summary>
    Private _CurrentSourceFilename As String
    Public Property CurrentSourceFilename As String
        Get
            Return _CurrentSourceFilename
        End Get
        Private Set(value As String)
            If (Me._CurrentSourceFilename Is Nothing OrElse Not Me._CurrentSourceFilename.Equals(value)) Then
                Me._CurrentSourceFilename = value
                Me.NotifyPropertyChanged("CurrentSourceFilename")
            End If
        End Set
    End Property
    Private _CurrentDestinationFilename As String
    Public Property CurrentDestinationFilename As String
        Get
            Return _CurrentDestinationFilename
        End Get
        Private Set(value As String)
            If (Me._CurrentDestinationFilename Is Nothing OrElse Not Me._CurrentDestinationFilename.Equals(value)) Then
                Me._CurrentDestinationFilename = value
                Me.NotifyPropertyChanged("CurrentDestinationFilename")
            End If
        End Set
    End Property

#Region "Public Read Only PRoperties"
    ''' <summary>
    ''' Scale factor in percent from the latest AddFromFile, where 100 means unchanged.
    ''' </summary>
    Private m_sCurItemScaleFactor As Single
    Public ReadOnly Property CurrentItemScaleFactor As Single
        Get
            Return m_sCurItemScaleFactor
        End Get
    End Property

    ''' <summary>
    ''' Set only by the normalising scan, so it keeps the value from the last scanned source.
    ''' </summary>
    Private m_sCurItemMaxPercentage As Single
    Public ReadOnly Property CurrentItemMaxPercentage As Single
        Get
            Return m_sCurItemMaxPercentage
        End Get
    End Property

    ''' <summary>
    ''' The same peak as a 16-bit value; in RMS mode filtered sample values may raise it further.
    ''' </summary>
    Private m_iCurItemPeakValue As Short
    Public ReadOnly Property CurrentItemPeakValue As Short
        Get
            Return m_iCurItemPeakValue
        End Get
    End Property
    Public ReadOnly Property LastErrorCode As CopyResultEnum
        Get
            Return Me._LastErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Running total while adding; after closing, the library's own duration.
    ''' </summary>
    Public ReadOnly Property DestinationLength As TimeSpan
        Get
            Return tyDestination.Length
        End Get
    End Property

#End Region
#Region "Supporting types"
    ''' <summary>
    ''' Holds the format and the attributes to apply after creation; Normal attributes leave the
    ''' file as created.
    ''' </summary>
    Public Class CreateDestFileParams
        Public DestinationFormat As AudioFormat
        Public DestFileAttributes As System.IO.FileAttributes = IO.FileAttributes.Normal
    End Class
    ''' <summary>
    ''' StartTime and EndTime default to the −1 s sentinels for the whole file; CopyTags copies tags
    ''' from the original source after the copy.
    ''' </summary>
    Public Class CopyAudioFileParams

        Public DestinationFormat As AudioFormat
        Public StartTime As TimeSpan = TimeSpan.FromSeconds(-1)
        Public EndTime As TimeSpan = TimeSpan.FromSeconds(-1)
        Public CopyTags As Boolean = False
        Public DestFileAttributes As System.IO.FileAttributes = IO.FileAttributes.Normal
    End Class
#End Region
    ''' <summary>
    ''' Set by CreateDestinationFile, AddFile, CopyAudioFile and AutoFindExtro; AddSamples does not
    ''' update it.
    ''' </summary>
    Private _LastErrorCode As CopyResultEnum
End Class
