' Assembles a destination audio file from source audio: a destination is opened, spans of source
' files are appended one second at a time, and the file is closed. Appending can first scan a span
' to derive a peak or 50 ms RMS normalisation scale, converts rate or channels through the
' compression object when formats differ, trims quiet lead-in, and holds back a tail that is mixed
' into the next appended file. The destination record, the retained tail and the last result code
' are shared instance state, so CreateDestinationFile comes before AddFile or AddSamples, and
' FinishDestAudioFile or AbandonDestAudioFile ends the sequence.
Option Explicit On


Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports PSqAUDIOCOMPRESS2Lib
Imports PSqAUDIOFILE2Lib
Imports PSqAUDIOINFORMATION2Lib
Imports PSqAUDIOTRANSFORM2Lib
Imports GaldeLio.Common5

Namespace Multimedia5

Public Class CopyAudioFile
    Implements INotifyPropertyChanged
#Region "API DECLARATIONS"
    ''' <summary>
    ''' Native scan of an unmanaged buffer of 16-bit samples. The returned Single is used below as
    ''' the buffer's highest level in percent of full scale. The two ByRef level arguments are
    ''' passed as zero and never read back. The buffer address is declared as a 32-bit Integer, so
    ''' callers convert the pointer with ToInt32.
    ''' </summary>
    Private Declare Function psAudioScanBufferForMaxLevel Lib "psAudio.dll" Alias "AudioScanBufferForMaxLevel" (ByVal pBuffer As Integer,
                                                                             ByVal BufLen As Integer,
                                                                             ByVal NumberChannels As Short, ByRef pMaxLeftLevel As Single,
                                                                             ByRef pMaxRightLevel As Single,
                                                                             ByVal volStep As Short) As Single
#End Region
    ''' <summary>
    ''' With one second per read, each read asks for SampleRate sample frames: 44100 frames, or
    ''' 88200 Shorts in stereo, at 44.1 kHz. The scan loop, the copy loop and the size of the scan's
    ''' unmanaged scratch block all scale from this value.
    ''' </summary>
    Private Const SECS_TO_READ As Integer = 1               'amount of audio to read at once (2 KB per second) for compression, transformation etc.
    ''' <summary>
    ''' At 44100 Hz one RMS buffer is 44100 × 50 / 1000 = 2205 frames. The dB values of these short
    ''' buffers are what RMS normalisation sorts and ranks.
    ''' </summary>
    Private Const RMS_BUF_MSECS As Integer = 50             'the period of buffers for calcluating RMS values (ms)
    Private Const DEFMIXVOLUME As Integer = 75              'the default volume for mixing
    ''' <summary>
    ''' Interleaved audio in destination channel order, held back from the end of the previous
    ''' AddFile call that used a retain time. It is mixed into the first buffers of the next added
    ''' file, or written unmixed at the end by FinishDestAudioFile.
    ''' </summary>
    Private iArrRetained() As Short                         'holds the audio retained from just added audio
    ''' <summary>
    ''' Counted in destination frames (Shorts divided by destination channels), not in Shorts. Any
    ''' value above zero means iArrRetained still holds audio waiting to be mixed, and it also caps
    ''' each read size in AddFromFile.
    ''' </summary>
    Private lRetainedSamples As Integer            'length of audio retained (in samples)

#Region "CLASS VARIABLES"
    ''' <summary>
    ''' The one destination record for the instance. CreateDestinationFile fills it, AddFromFile and
    ''' AddSamples write through it and grow TotalSamples and Length, and CloseAudioFile finalises
    ''' it. CopyFile is a structure, so methods take it ByRef for their changes to land in this
    ''' field.
    ''' </summary>
    Dim tyDestination As CopyFile = New CopyFile()                    'the properties of destination audio file
    Private _NCTTransform As AudioTransform2           'the audio transformer object
    Private _NCTCompress As AudioCompress2             'the audio compression/decompression object
#End Region
#Region "STRUCTURES"
    ''' <summary>
    ''' Value-type record pairing an open AudioFile2 with its format and running totals.
    ''' TotalSamples counts frames per channel, and Length is kept alongside it as frames divided by
    ''' the sample rate.
    ''' </summary>
    Private Structure CopyFile
        Dim NCTFile As AudioFile2
        Dim AudioFormat As AudioFormat
        Dim Length As TimeSpan
        Dim TotalSamples As Integer
    End Structure
    ''' <summary>
    ''' Options for CopyAudioFile. A StartTime or EndTime of -1 second means the start or the end of
    ''' the source. A null DestinationFormat means the format comes from the source, or from the
    ''' Media Foundation conversion. Zero fields in a supplied format are filled in from the source.
    ''' </summary>
    Public Class CopyAudioFileParams
        Public DestinationFormat As AudioFormat
        Public StartTime As TimeSpan = TimeSpan.FromSeconds(-1)
        Public EndTime As TimeSpan = TimeSpan.FromSeconds(-1)
        Public CopyTags As Boolean = False
        Public DestFileAttributes As System.IO.FileAttributes = IO.FileAttributes.Normal
    End Class
    ''' <summary>
    ''' Options for opening a destination. DestinationFormat is required, and a null value gives
    ''' NoDestFileFormat. Attributes other than Normal are applied after the file has been created.
    ''' </summary>
    Public Class CreateDestFileParams
        Public DestinationFormat As AudioFormat
        Public DestFileAttributes As System.IO.FileAttributes = IO.FileAttributes.Normal
    End Class
#End Region

#Region "PROPERTY-CHANGED"
    '*********************************** This region needs to be included in order to bubble-up property changes from class to containing object
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every property setter funnels through here, and each setter calls it only when the stored
    ''' value really changes, so bound listeners get one event per actual change.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    '***********************************
#End Region
#Region "PROPERTIES - COPY PARAMETERS"
    Dim _CopyDescription As String
    Public Property CopyDescription As String 'used as a name for labelling copied audio file
        Get
            Return _CopyDescription
        End Get
        Set(ByVal value As String)
            ' The Nothing test lets the first assignment store and announce a value even when it
            ' is Nothing, since Equals cannot be called on a null field.
            If _CopyDescription Is Nothing OrElse Not _CopyDescription.Equals(value) Then
                _CopyDescription = value
                NotifyPropertyChanged("CopyDescription")
            End If
        End Set
    End Property
    Dim _Normalise As Boolean 'normalise level (to highest sample value)?
    Public Property Normalise As Boolean
        Get
            Return _Normalise
        End Get
        Set(ByVal value As Boolean)
            If Not _Normalise.Equals(value) Then
                _Normalise = value
                NotifyPropertyChanged("Normalise")
            End If
        End Set
    End Property

    Dim _NormalisePercentage As Single 'to what decimal precentage
    Public Property NormalisePercentage As Single
        Get
            Return _NormalisePercentage
        End Get
        Set(ByVal value As Single)
            ' Clamped before the comparison, so out-of-range input is stored as the nearest bound:
            ' 150 becomes 100 and 0 becomes 0.00001. The value is the target level in percent that
            ' both normalisation modes in AddFromFile scale towards.
            value = ModGeneral.ToRange(value, 0.00001F, 100)
            If Not _NormalisePercentage.Equals(value) Then
                _NormalisePercentage = value
                NotifyPropertyChanged("NormalisePercentage")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Peak scales so that the loudest scanned level reaches NormalisePercentage. RMS scales from a
    ''' high-percentile 50 ms RMS level instead, then backs off if that would push the scanned peak
    ''' past 100%.
    ''' </summary>
    Public Enum NormaliseModeEnum
        Peak
        RMS
    End Enum
    Dim _NormalisationMode As NormaliseModeEnum = NormaliseModeEnum.Peak
    Public Property NormalisationMode As NormaliseModeEnum
        Get
            Return _NormalisationMode
        End Get
        Set(ByVal value As NormaliseModeEnum)
            If Not _NormalisationMode.Equals(value) Then
                _NormalisationMode = value
                NotifyPropertyChanged("NormalisationMode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' When true, AddFromFile trims leading audio quieter than AutoTopThreshold from the first
    ''' buffers of each added span until audible audio appears, and records the trimmed time in
    ''' AutoTopTimeDiscarded.
    ''' </summary>
    Dim _AutoTop As Boolean 'remove top if below threshold (dB)
    Public Property AutoTop As Boolean
        Get
            Return _AutoTop
        End Get
        Set(ByVal value As Boolean)
            If Not _AutoTop.Equals(value) Then
                _AutoTop = value
                NotifyPropertyChanged("AutoTop")
            End If
        End Set
    End Property

    Dim _AutoTopThreshold As Single 'threshold level (%)
    Public Property AutoTopThreshold As Single
        Get
            Return _AutoTopThreshold
        End Get
        Set(ByVal value As Single)
            ' Stored as a percentage and converted to dB with PercentToDB when trimming. It is
            ' clamped into the same range as NormalisePercentage.
            value = ModGeneral.ToRange(value, 0.00001F, 100)
            If Not _AutoTopThreshold.Equals(value) Then
                _AutoTopThreshold = value
                NotifyPropertyChanged("AutoTopThreshold")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reset to zero at the start of every AddFromFile run and increased for each trimmed buffer,
    ''' so it reports only the most recently added span. The setter is private and raises a change
    ''' notification each time it grows.
    ''' </summary>
    Dim _AutoTopTimeDiscarded As TimeSpan
    Public Property AutoTopTimeDiscarded As TimeSpan
        Get
            Return _AutoTopTimeDiscarded
        End Get
        Private Set(value As TimeSpan)
            If Not _AutoTopTimeDiscarded.Equals(value) Then
                _AutoTopTimeDiscarded = value
                NotifyPropertyChanged("AutoTopTimeDiscarded")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Volume given to both the new buffer and the retained tail when MixArrays overlaps them. It
    ''' starts at 75 and is clamped into 0.00001..100.
    ''' </summary>
    Dim _MixVolume As Single = DEFMIXVOLUME
    Public Property MixVolume As Single
        Get
            Return _MixVolume
        End Get
        Set(value As Single)
            value = ModGeneral.ToRange(value, 0.00001F, 100)
            If Not _MixVolume.Equals(value) Then
                _MixVolume = value
                NotifyPropertyChanged("MixVolume")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates the transform and compression objects once per instance and reuses them for every
    ''' copy. Smoothing is switched off on both channels, with a zero smoothing time, before any
    ''' transform call is made.
    ''' </summary>
    Public Sub New()
        Dim sMethod As String = "Start CCopyAudioFileNCT:New"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)
        _NCTTransform = New AudioTransform2 'NCT transform object
        With _NCTTransform
            .SmoothTime = 0
            .SmoothLeftEnabled = False
            .SmoothRightEnabled = False
        End With
        _NCTCompress = New AudioCompress2
        sMethod = "Finish CCopyAudioFileNCT:New"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)

    End Sub
#End Region
#Region "PROPERTIES - READONLY"
    ''' <summary>
    ''' Set by most public operations and by the private helpers they call, and turned into text by
    ''' GetLastErrorDescription. AddSamples returns its result without storing it here.
    ''' </summary>
    Dim _LastErrorCode As CopyResultEnum
    Dim _CurrentSourceFilename As String
    Public Property CurrentSourceFilename As String
        Get
            Return _CurrentSourceFilename
        End Get
        Private Set(value As String)
            If _CurrentSourceFilename Is Nothing OrElse Not _CurrentSourceFilename.Equals(value) Then
                _CurrentSourceFilename = value
                NotifyPropertyChanged("CurrentSourceFilename")
            End If
        End Set
    End Property
    Dim _CurrentDestinationFilename As String
    Public Property CurrentDestinationFilename As String
        Get
            Return _CurrentDestinationFilename
        End Get
        Private Set(value As String)
            If _CurrentDestinationFilename Is Nothing OrElse Not _CurrentDestinationFilename.Equals(value) Then
                _CurrentDestinationFilename = value
                NotifyPropertyChanged("CurrentDestinationFilename")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A value of 100 means no scaling. AddFromFile resets it to 100 for each span and replaces it
    ''' only when normalising finds a usable level. It is computed as 100 × target ÷ measured level,
    ''' for example 100 × 90 / 45 = 200 when a 45% peak should reach 90%.
    ''' </summary>
    Dim m_sCurItemScaleFactor As Single      'the scaling factor for the most recently added item
    Public ReadOnly Property CurrentItemScaleFactor As Single
        Get
            Return m_sCurItemScaleFactor
        End Get
    End Property
    ''' <summary>
    ''' Highest level returned by the native scan over the scanned span. Peak mode divides by it to
    ''' get the scale, and RMS mode uses it as the clipping limit.
    ''' </summary>
    Dim m_sCurItemMaxPercentage As Single       'the maximum (highest) level (as a % of system max) of most recently added item
    Public ReadOnly Property CurrentItemMaxPercentage As Single
        Get
            Return m_sCurItemMaxPercentage
        End Get
    End Property
    ''' <summary>
    ''' Derived from the peak percentage: 50% gives CShort(0.5 × 32767) = 16384. In RMS mode it is
    ''' also raised to any larger raw sample seen after the high-pass filter.
    ''' </summary>
    Dim m_iCurItemPeakValue As Short     'the maximum value of samples  of most recently added item
    Public ReadOnly Property CurrentItemPeakValue As Short
        Get
            Return m_iCurItemPeakValue
        End Get
    End Property
    Public ReadOnly Property LastErrorCode As CopyResultEnum
        Get
            Return _LastErrorCode
        End Get
    End Property
    ''' <summary>
    ''' Running total kept while writing. CloseAudioFile replaces it with the duration the file
    ''' object reports when the file is closed.
    ''' </summary>
    Public ReadOnly Property DestinationLength As TimeSpan
        Get
            Return tyDestination.Length
        End Get
    End Property
    ''' <summary>
    ''' Zero is success and every failure is negative. That is why callers can test a result with a
    ''' bare If ret Then: any nonzero value means failure.
    ''' </summary>
    Public Enum CopyResultEnum
        OK = 0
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
#End Region
#Region "ADD DESTINATION"
    ''' <summary>
    ''' Validates in order (file name, params, format present, positive FormatType, sample rate,
    ''' channel count) and returns the first failure, then opens the file through OpenDstAudioFile.
    ''' tyFile is ByRef so the opened AudioFile2 and the zeroed totals reach the caller's record.
    ''' The destination name is published only after a successful open, and AbandonDestAudioFile
    ''' relies on that name to know there is a file to remove.
    ''' </summary>
    Private Function CreateDstFile(ByVal fileName As String, ByVal params As CreateDestFileParams, ByRef tyFile As CopyFile, ByVal silentMode As Boolean) As CopyResultEnum
        Dim sMethod As String
        sMethod = "Start CreateDstFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)
        'add a destination file.
        If fileName = "" Then
            _LastErrorCode = CopyResultEnum.InvalidDestFile
            sMethod = "Finish CreateDstFile:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If

        If params Is Nothing Then
            _LastErrorCode = CopyResultEnum.InvalidDestFile
            sMethod = "Finish CreateDstFile:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If

        With params
            If .DestinationFormat Is Nothing Then
                _LastErrorCode = CopyResultEnum.NoDestFileFormat
                sMethod = "Finish CreateDstFile:" & _LastErrorCode.ToString
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return _LastErrorCode
            End If
            With .DestinationFormat
                'check if the relevant values are valid
                If .FormatType <= 0 Then
                    _LastErrorCode = CopyResultEnum.InvalidDestinationFormat
                    sMethod = "Finish CreateDstFile:" & _LastErrorCode.ToString
                    ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                    Return _LastErrorCode
                End If
                If Not Multimedia5Shared.CheckSampleRate(.SampleRate) Then
                    _LastErrorCode = CopyResultEnum.InvalidSamplerate
                    sMethod = "Finish CreateDstFile:" & _LastErrorCode.ToString
                    ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                    Return _LastErrorCode
                End If
                If Not Multimedia5Shared.CheckNumberChannels(.Channels) Then
                    _LastErrorCode = CopyResultEnum.InvalidChannels
                    sMethod = "Finish CreateDstFile:" & _LastErrorCode.ToString
                    ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                    Return _LastErrorCode
                End If
            End With
            ' The format has to be stored before opening, because OpenDstAudioFile picks the
            ' encoder and its settings from tyFile.AudioFormat.
            tyFile.AudioFormat = .DestinationFormat
            ' Only a failed delete of an existing file keeps its own code. Every other open
            ' failure is reported as OpenDestFileFail.
            Select Case OpenDstAudioFile(fileName, tyFile, .DestFileAttributes, silentMode)
                Case CopyResultEnum.OK
                Case CopyResultEnum.DelExistingDestFileFail
                    _LastErrorCode = CopyResultEnum.DelExistingDestFileFail
                    Return _LastErrorCode
                Case Else
                    _LastErrorCode = CopyResultEnum.OpenDestFileFail
                    Return _LastErrorCode
            End Select
            CurrentDestinationFilename = fileName
            _LastErrorCode = CopyResultEnum.OK
            sMethod = "Finish CreateDstFile:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End With
    End Function
    ''' <summary>
    ''' Public entry that always targets the instance's destination record. Call this before AddFile
    ''' or AddSamples, which fail with InvalidDestFile while no destination is open. It does not
    ''' close an AudioFile2 already held in the record, so end an earlier destination with
    ''' FinishDestAudioFile first.
    ''' </summary>
    Public Function CreateDestinationFile(ByVal destFileName As String, ByVal params As CreateDestFileParams, Optional ByVal silentMode As Boolean = False) As CopyResultEnum
        Return CreateDstFile(destFileName, params, tyDestination, silentMode)
    End Function
    ''' <summary>
    ''' Scan events bracket the normalisation scan and the Media Foundation pre-conversion; Add
    ''' events bracket the copy phase. A handler sets the ByRef cancel argument to stop. Progress is
    ''' raised only when the whole-number percentage changes.
    ''' </summary>
    Public Event ScanAudioStartEvent(ByRef cancel As Boolean)
    Public Event ScanAudioProgressEvent(ByVal percentComplete As Single, ByRef cancel As Boolean)
    Public Event ScanAudioEndEvent()
    Public Event AddAudioStartEvent(ByRef cancel As Boolean)
    Public Event AddAudioProgressEvent(ByVal percentComplete As Single, ByRef cancel As Boolean)
    Public Event AddAudioEndEvent()
    ''' <summary>
    ''' Validates the times against the source and, when normalising, scans the span to set the
    ''' scale. It then rereads the span from stSample, converting, trimming, amplifying and mixing
    ''' each one-second buffer before writing it. retainLastSecs splits the span so its last part
    ''' collects in iArrRetaining and becomes iArrRetained for the next call. cancelled is ByVal, so
    ''' a cancel lives only in this call's local copy. tySource must already be open, and the caller
    ''' closes it.
    ''' </summary>
    Private Function AddFromFile(ByRef tySource As CopyFile, ByVal startTime As TimeSpan, ByVal endTime As TimeSpan, ByVal retainLastSecs As TimeSpan, ByVal cancelled As Boolean) As CopyResultEnum
        Dim sMethod As String
        sMethod = "Start AddFromFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)

        'adds a file to the current copy operation
        'Optional retainlastsecs indicates that some (up to retainLastSecs long) of the audio file will be retained
        '   this allows overlaps between segments to be added.
        Dim lWantedlengthToCopy As Integer  'in samples
        Dim stSample As Integer
        Dim endSample As Integer
        Dim stRMSSamples As Integer
        Dim lNumberRmsBuffers As Integer
        Dim lastReadSize As Integer
        Dim lSamplesRead As Integer                 'the actual number of samples read (per channel) in the current read operation
        Dim waveBuf() As Short
        Dim bytBuf() As Byte = Nothing                          'used when compressing data
        Dim arraysize As Integer
        Dim cnLengthRead As Integer
        Dim bConvertChannels As Boolean
        Dim channels As Short
        Dim fPercScale As Single    'used to hold scale factor for most recently added buffer of audio and to transform RMS to Scale factor
        Dim iTotalRMSSample As Integer 'counts the number of samples evaluated so far (used to calculate RMS)
        ' Starts as a one-element placeholder. cnt, not the array's size, says whether it holds
        ' audio yet, because the first held-back buffer replaces it outright.
        Dim iArrRetaining(0) As Short                                                               'holds audio whilst it is waiting to be mixed into the next audio segment added (if retaining last few secs)
        Dim ncnt As Short                                                                           'counts the number of samples in a buffer (used when calculating RMS)
        Dim iArrRMSBuffersLeft(0) As Double                                           'holds the current buffer of audio for calculating RMS levels
        Dim bToEndOfFile As Boolean                                                                 'set when the audio is copied up to the end of the source file
        Dim bAfterCutPoint As Boolean                                                               'set to indicate where AddAudio is between cutpoints
        Dim bLastLoop As Boolean                                                                    'set when the last part of the audio (to be retained) is being copied
        Dim lenAudioRead As Integer                                                                'holds the number of samples read when reading audio to copy
        Dim lCheckLen As Integer                                                                   'used to estimate new position
        Dim lastreported As Short                                                                  'the last progress percentage reported
        Dim cnt As Integer                                                                          'the number of samples held in iArrRetaining

        ' Reset before any validation, so even a call that fails leaves the discarded time at
        ' zero.
        AutoTopTimeDiscarded = TimeSpan.Zero

        If tySource.NCTFile Is Nothing Then
            'the source file hasn't been opened
            _LastErrorCode = CopyResultEnum.InvalidSourceFile
            Return _LastErrorCode
        End If

        If tyDestination.NCTFile Is Nothing Then
            sMethod = "AddFromFile: NCTFile is nothing "
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            _LastErrorCode = CopyResultEnum.InvalidDestFile
            Return _LastErrorCode
        End If


        ' Stays true when copying runs to the end of the source. While it is true, the loops don't
        ' clamp reads to the wanted length and stop instead when the file returns no more audio.
        bToEndOfFile = True
        lenAudioRead = 0

        With tySource.AudioFormat
            ' The -1 second sentinel means the start of the file; any other value must not lie
            ' past the source length. Seconds become a sample index at the source rate: 2.5 s at
            ' 44100 Hz is sample 110250.
            If startTime = TimeSpan.FromSeconds(-1) Then
                startTime = TimeSpan.Zero
                stSample = 0
            Else
                sMethod = "Checking start time"
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
                If startTime = TimeSpan.FromSeconds(-1) Or startTime > tySource.Length Then
                    _LastErrorCode = CopyResultEnum.InvalidStartTime
                    sMethod = "Finish AddFromFile:" & _LastErrorCode.ToString
                    ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                    Return _LastErrorCode
                End If
                stSample = CInt(startTime.TotalSeconds * .SampleRate)
            End If
            If endTime = TimeSpan.FromSeconds(-1) Then
                endTime = tySource.Length
                endSample = tySource.TotalSamples
            Else
                ' Times are compared at millisecond precision. An end time within rounding of the
                ' length, such as 180.0004 s against 180.0001 s (both 180.000), counts as copying
                ' to the end: endSample becomes TotalSamples and reads are not clamped.
                If Math.Round(endTime.TotalSeconds, 3) >= Math.Round(tySource.Length.TotalSeconds, 3) Then
                    endTime = tySource.Length
                    endSample = tySource.TotalSamples
                Else
                    endSample = CInt(endTime.TotalSeconds * .SampleRate)
                    bToEndOfFile = False
                End If
            End If
            sMethod = "Checking stSample"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
            ' An equal start and end is accepted and gives a wanted length of zero, which skips
            ' the normalisation scan entirely.
            If stSample > endSample Then
                _LastErrorCode = CopyResultEnum.StartLaterThanEnd
                sMethod = "Finish AddFromFile:" & _LastErrorCode.ToString
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return _LastErrorCode
            End If
            lWantedlengthToCopy = endSample - stSample
            If retainLastSecs > TimeSpan.Zero Then
                ' lCheckLen is the frame count after which the held-back part begins. At 44100 Hz,
                ' a wanted 10 s is 441000 frames, and retaining 2 s gives 441000 − 88200 = 352800.
                ' It is clamped into 0..wanted, so a retain time longer than the span holds back
                ' all of it. A value of -1 marks that nothing is retained.
                lCheckLen = CInt(ModGeneral.ToRange(lWantedlengthToCopy - (retainLastSecs.TotalSeconds * .SampleRate), 0, lWantedlengthToCopy))
            Else
                lCheckLen = -1
            End If
            channels = CShort(.Channels)
        End With
        ' Conversion through the compression object is needed when either the rate or the channel
        ' count differs. With matching formats, buffers are written as read.
        If (tySource.AudioFormat.SampleRate <> tyDestination.AudioFormat.SampleRate) Or
          (tySource.AudioFormat.Channels <> tyDestination.AudioFormat.Channels) Then
            bConvertChannels = True
        End If
        Dim channels2 As Short
        With tyDestination.AudioFormat
            channels2 = CShort(.Channels)
        End With

        ' The transform is set to the source layout first because the scan filters and measures
        ' raw source buffers. It is switched to the destination layout once the scan is over.
        With _NCTTransform
            .ArrayChannels = tySource.AudioFormat.Channels
            .ArrayFrequency = tySource.AudioFormat.SampleRate
            m_sCurItemScaleFactor = 100 'default - no scaling
            ' The scan runs only when normalising a non-empty span; otherwise the scale stays at
            ' 100. The scratch block is sized from the larger rate as rate × 4 × seconds, doubled,
            ' in bytes. At 44100 Hz that is 176400 × 2 = 352800 bytes, which holds one second of
            ' stereo 16-bit audio (176400 bytes). Every exit from the scan frees the block.
            If _Normalise And lWantedlengthToCopy > 0 Then
                'if normalisation is required, then scan the audio to find the highest level
                'first allocate memory to hold waveform
                Dim hWave As IntPtr = Marshal.AllocHGlobal(Math.Max(CInt(tySource.AudioFormat.SampleRate) * 4 * SECS_TO_READ, CInt(tyDestination.AudioFormat.SampleRate) * 4 * SECS_TO_READ) * 2)
                RaiseEvent ScanAudioStartEvent(cancelled)
                If cancelled Then
                    Marshal.FreeHGlobal(hWave)
                    Return CopyResultEnum.Cancelled
                End If
                ' The scan reads exactly the span the copy will use. The copy phase seeks back to
                ' stSample afterwards.
                tySource.NCTFile.SeekFile(stSample, FileSeekConstants.BEGIN_POS)
                m_sCurItemMaxPercentage = 0
                m_iCurItemPeakValue = 0
                iTotalRMSSample = 0
                ' One slot per 50 ms buffer: 10 s at 44100 Hz gives 441000 / 2205 = 200, so the
                ' array spans indexes 0..200. The counter is incremented before each store, so the
                ' first dB value lands at index 1 and index 0 keeps its initial 0. Values beyond
                ' the end of the array are dropped.
                If _NormalisationMode = NormaliseModeEnum.RMS Then
                    'set up RMS buffer counters
                    stRMSSamples = CInt(tySource.AudioFormat.SampleRate * RMS_BUF_MSECS / 1000)
                    lNumberRmsBuffers = CInt(lWantedlengthToCopy / stRMSSamples)
                    ReDim iArrRMSBuffersLeft(lNumberRmsBuffers)
                End If
                bAfterCutPoint = Not _AutoTop   'if we are not trimming the start of the audio then assume we are after the cut point
                lastreported = -1
                Dim cbRmsBufferCount As Integer = 0
                Do
                    ' Scan progress is frames scanned over frames wanted. lastreported starts at
                    ' -1 so that 0% is reported first, and repeats of the same whole percentage
                    ' are suppressed.
                    Dim percDone As Short = CShort(ModGeneral.ToRange(100 * ((iTotalRMSSample / lWantedlengthToCopy)), 0, 100))
                    If percDone <> lastreported Then
                        RaiseEvent ScanAudioProgressEvent(percDone, cancelled)
                        If cancelled Then
                            Exit Do
                        End If
                        lastreported = percDone
                    End If

                    ' Each read is one second of frames. The last read is shortened to what
                    ' remains unless copying to the end of the file; in that case the loop ends
                    ' when a read returns one element or fewer.
                    lastReadSize = CInt(tySource.AudioFormat.SampleRate * SECS_TO_READ)
                    If iTotalRMSSample + lastReadSize > lWantedlengthToCopy AndAlso Not bToEndOfFile Then
                        lastReadSize = lWantedlengthToCopy - iTotalRMSSample
                    End If
                    If lastReadSize <= 0 Then
                        Exit Do
                    End If
                    waveBuf = CType(tySource.NCTFile.ReadFile(lastReadSize), Short())
                    If waveBuf.GetUpperBound(0) <= 0 Then 'if no more items to copy then exit routine
                        Exit Do
                    End If

                    ' ReadFile returns interleaved Shorts, so dividing by channels gives frames:
                    ' 88200 stereo Shorts are 44100 frames.
                    lSamplesRead = CInt((waveBuf.GetUpperBound(0) + 1) / channels)
                    iTotalRMSSample += lSamplesRead

                    'copy wave into segment for scanning for VU levels etc
                    Dim lenBytesRead As Integer = waveBuf.GetUpperBound(0) + 1
                    ' lenBytesRead holds a count of Shorts, not bytes. Marshal.Copy copies that
                    ' many Shorts into the scratch block, and the same count is passed to the
                    ' native scan as the buffer length. Buffers of fewer than 24 Shorts are not
                    ' measured and count as level 0.
                    Marshal.Copy(waveBuf, 0, hWave, lenBytesRead)
                    If lenBytesRead >= 24 Then
                        fPercScale = psAudioScanBufferForMaxLevel(hWave.ToInt32, lenBytesRead, channels, 0, 0, 24)  'NOTE - Problem arises when only left channel has data because right channel offset is erroneously calculated - besides without considering left/right channels Single value is wrong.
                    Else
                        fPercScale = 0
                    End If
                    ' Only a new maximum updates the peak, so the stored peak is the loudest
                    ' buffer of the whole span.
                    If fPercScale > m_sCurItemMaxPercentage Then
                        m_sCurItemMaxPercentage = fPercScale
                        m_iCurItemPeakValue = CShort((fPercScale / 100) * (System.Int16.MaxValue))
                    End If

                    'assign buffer for monitoring RMS
                    Dim dRmsBufferCountLeft, dRmsBufferCountRight As Double

                    ' RMS mode also filters the buffer in place with HighPassFilter, then walks it
                    ' frame by frame, tracking the largest raw sample and summing squares per
                    ' channel. Every stRMSSamples frames it stores one dB value and restarts the
                    ' sums. The sums and ncnt are reset at the start of each read, so a partial 50
                    ' ms buffer is not carried over from one read to the next.
                    Select Case _NormalisationMode
                        Case NormaliseModeEnum.RMS  'evaluate RMS

                            dRmsBufferCountLeft = 0
                            dRmsBufferCountRight = 0
                            ncnt = 0
                            _NCTTransform.HighPassFilter(waveBuf, 150, 390)
                            For i As Integer = 0 To UBound(waveBuf) Step channels
                                If channels = 1 Then
                                    If waveBuf(i) > m_iCurItemPeakValue Then
                                        m_iCurItemPeakValue = waveBuf(i)
                                    End If
                                    dRmsBufferCountLeft += Math.Pow(waveBuf(i), 2)

                                Else
                                    ' In stereo, both channels of the frame feed the peak check,
                                    ' and left and right squares are summed separately. A trailing
                                    ' odd Short with no partner is not summed.
                                    If (i + 1) <= waveBuf.GetUpperBound(0) Then
                                        For j As Integer = 0 To 1
                                            If waveBuf(i + j) > m_iCurItemPeakValue Then
                                                m_iCurItemPeakValue = waveBuf(i + j)
                                            End If
                                        Next
                                        dRmsBufferCountLeft += Math.Pow(waveBuf(i), 2)
                                        dRmsBufferCountRight += Math.Pow(waveBuf(i + 1), 2)
                                    End If

                                End If

                                ncnt = CShort(ncnt + 1)
                                If ncnt >= stRMSSamples Then
                                    If channels = 2 Then
                                        ' Stereo sums are averaged before the root, giving one RMS
                                        ' over both channels. With left and right sums of 2×10^9
                                        ' and 1×10^9 over 2205 frames, the value is √(1.5×10^9 /
                                        ' 2205) ≈ 825.
                                        dRmsBufferCountLeft = (dRmsBufferCountLeft + dRmsBufferCountRight) / 2
                                    End If
                                    ' A silent buffer gets an RMS of 1 instead of 0 so the
                                    ' logarithm stays finite. It then lands at about −90.3 dB.
                                    If dRmsBufferCountLeft > 0 Then
                                        dRmsBufferCountLeft = Math.Sqrt(dRmsBufferCountLeft / ncnt)
                                    Else
                                        dRmsBufferCountLeft = 1
                                    End If
                                    ' Converts to dB relative to full scale, using log10 through
                                    ' natural logs. An RMS of 3277 gives 20 × log10(3277 / 32767)
                                    ' ≈ −20 dB, and full scale gives 0 dB.
                                    dRmsBufferCountLeft = 20 * (Math.Log(dRmsBufferCountLeft / System.Int16.MaxValue) / Math.Log(10))
                                    cbRmsBufferCount += 1
                                    If cbRmsBufferCount < iArrRMSBuffersLeft.Count Then
                                        iArrRMSBuffersLeft(cbRmsBufferCount) = dRmsBufferCountLeft
                                    End If
                                    dRmsBufferCountLeft = 0
                                    dRmsBufferCountRight = 0
                                    ncnt = 0
                                End If
                            Next

                    End Select

                Loop

                ' The stored dB values are sorted ascending and the entry at 95% of the stored
                ' count is picked, a level that only the loudest buffers exceed. With 200 buffers
                ' the pick is index 190. The index is capped at the last element.
                If _NormalisationMode = NormaliseModeEnum.RMS And cbRmsBufferCount > 0 Then
                    'refer to the psnormaliser.vb file for the algorithm used here
                    Array.Sort(iArrRMSBuffersLeft)
                    Dim modi As Integer = CInt(cbRmsBufferCount * 0.95)
                    If modi > UBound(iArrRMSBuffersLeft) Then
                        modi = UBound(iArrRMSBuffersLeft)
                    End If
                    ' The chosen dB level is turned back into a percentage, and the scale is
                    ' target ÷ level. For a 90% target and a 30% level the scale is 3. If the
                    ' scanned peak is 50%, 50 × 3 = 150 would exceed 100, so the scale drops to
                    ' 100 / 50 = 2 and the stored factor becomes 200. A level of 0% leaves the
                    ' factor at 100.
                    fPercScale = ModGeneral.ToRange(.DBToPercent(CSng(iArrRMSBuffersLeft(modi))), 0.0F, 100.0F)
                    If fPercScale > 0 Then
                        fPercScale = _NormalisePercentage / fPercScale

                        If m_sCurItemMaxPercentage * fPercScale > 100 Then  'is the RMS normalisation scale too big (ie would cause clipping)?
                            fPercScale = 100 / m_sCurItemMaxPercentage
                        End If

                        m_sCurItemScaleFactor = fPercScale * 100
                    End If

                ElseIf m_sCurItemMaxPercentage > 0 Then
                    ' Peak mode, or RMS mode with no stored buffers, uses factor = 100 × target ÷
                    ' peak, for example 100 × 90 / 45 = 200. A peak of 0 leaves the factor at 100
                    ' and avoids a divide by zero.
                    m_sCurItemScaleFactor = 100 * (_NormalisePercentage / m_sCurItemMaxPercentage)
                End If

                ' The 100% and end events are raised even after a cancel. The cancel is acted on
                ' only after the scratch block has been freed.
                RaiseEvent ScanAudioProgressEvent(100, cancelled)
                RaiseEvent ScanAudioEndEvent()
                If hWave <> IntPtr.Zero Then
                    Marshal.FreeHGlobal(hWave)
                End If
                If cancelled Then
                    Return CopyResultEnum.Cancelled
                End If
            End If  'if normalising

        End With
        ' From here the transform works on destination-format buffers, because amplifying,
        ' trimming and mixing all run after any conversion.
        With _NCTTransform
            .ArrayChannels = tyDestination.AudioFormat.Channels
            .ArrayFrequency = tyDestination.AudioFormat.SampleRate
        End With
        ' The encoder takes source-format PCM arrays and produces PCM at the destination rate and
        ' channel count. The loop below reads its byte output back as 16-bit samples. It is used
        ' only when bConvertChannels is set.
        With _NCTCompress
            'if we are to compress audio then set up the NCT compression object
            '(slightly confusingly the format array IS the target format - cos we transform ready for compression
            .SetFormatArray(CType(tySource.AudioFormat.SampleRate, PSqAUDIOCOMPRESS2Lib.FrequencyConstants), tySource.AudioFormat.Channels)
            ' and we want to compress from PCM
            .SetFormatPCM(CType(tyDestination.AudioFormat.SampleRate, PSqAUDIOCOMPRESS2Lib.FrequencyConstants), tyDestination.AudioFormat.Channels, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
            .InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV) 'we are always encoding to Wave format
        End With

        'sort out the audio to be mixed in (retained overlaps)
        RaiseEvent AddAudioStartEvent(cancelled)

        If cancelled Then
            Return CopyResultEnum.Cancelled
        End If

        ' Rewinds to the start of the span, because the scan, when it ran, left the file position
        ' at the end of the span.
        tySource.NCTFile.SeekFile(stSample, FileSeekConstants.BEGIN_POS)

        Dim readTotal As Integer = 0    'keep track of how much audio has been copied from a file
        ' With AutoTop off, the whole span counts as past the cut point. With it on, trimming
        ' continues until a trimmed buffer still holds audio.
        bAfterCutPoint = Not _AutoTop   'if we are not trimming the start of the audio then assume we are after the cut point

        Do
            ' Copy progress; the Max with 1 guards against a zero wanted length. lastreported is
            ' not reset here. It keeps the scan's last value, or its initial 0 when no scan ran,
            ' so the first report goes out only once the percentage differs from that value.
            Dim percDone As Short = CShort(ModGeneral.ToRange(100 * ((readTotal / ModGeneral.Max(lWantedlengthToCopy, 1))), 0, 100))
            If percDone <> lastreported Then
                RaiseEvent AddAudioProgressEvent(percDone, cancelled)
                If cancelled Then
                    Return CopyResultEnum.Cancelled
                End If
                lastreported = percDone
            End If

            ' Trace with 441000 wanted and lCheckLen 352800: reads of 44100 go on until readTotal
            ' reaches 308700, where the next read is cut to 352800 − 308700 = 44100. At 352800,
            ' bLastLoop is set and the remaining 88200 frames are read in one go. At 441000 the
            ' read size is 0 and the loop ends.
            lastReadSize = CInt(tySource.AudioFormat.SampleRate * SECS_TO_READ)
            If lCheckLen >= 0 Then
                If readTotal >= lCheckLen Then
                    bLastLoop = True
                    'this is the end of the audio we are copying
                    lastReadSize = lWantedlengthToCopy - readTotal
                ElseIf readTotal + lastReadSize >= lCheckLen Then
                    'we are approaching the end of the audio that we want to copy
                    lastReadSize = lCheckLen - readTotal
                End If
            End If
            ' When not copying to the end of the file, no read goes past the wanted length.
            If readTotal + lastReadSize > lWantedlengthToCopy AndAlso Not bToEndOfFile Then
                lastReadSize = lWantedlengthToCopy - readTotal
            End If
            ' While a retained tail from the previous file remains, each read is capped to its
            ' frame count, so the mix in the same pass uses up at most that tail. With equal rates
            ' and 30000 frames left, the next read is 30000 rather than 44100.
            If lRetainedSamples > 0 Then
                lastReadSize = Math.Min(lRetainedSamples, lastReadSize)
            End If
            If lastReadSize <= 0 Then 'if no more data is expected then break out of addfromfile loop
                Exit Do
            End If
            waveBuf = CType(tySource.NCTFile.ReadFile(lastReadSize), Short())
            ' Unlike the scan loop, a one-element read still counts here; only an empty array ends
            ' the copy.
            If UBound(waveBuf) < 0 Then
                Exit Do
                'no more audio to copy, so carry on with stuff after the loop
                'thats all the audio copy completed
            End If

            'else there is more audio to copy, lets concentrate on that
            lSamplesRead = CInt((waveBuf.GetUpperBound(0) + 1) / channels)
            readTotal += lSamplesRead
            ' EncodeArray returns bytes, which are copied into a Short array of bytes ÷ 2
            ' elements: 4000 bytes give an upper bound of 1999, or 2000 Shorts. LBound is included
            ' in the size in case the returned array is not zero-based.
            If bConvertChannels Then
                bytBuf = CType(_NCTCompress.EncodeArray(waveBuf), Byte())
                'and get the size of the resulting array
                arraysize = UBound(bytBuf) - LBound(bytBuf) + 1
                'this gets us to the beginning of the array - LBound thing is to cover if the array is not zero based (sometimes VB does stupid things with the arrays)
                cnLengthRead = CInt(arraysize / 2 - 1) 'find out the size of the audio in Shorts
                ReDim waveBuf(cnLengthRead)
                Buffer.BlockCopy(CType(bytBuf, Array), 0, CType(waveBuf, Array), 0, arraysize)
            End If


            'this is all the evaluation that needs to be done for an AutoTop trim - if when the check for the beginning of the audio is required
            'if AutoTop is NOT enabled then this evaluation will not occur

            If _AutoTop And Not bAfterCutPoint Then
                'evaluate audio buffers, looking for the cut point
                Dim originalLength As Double = (waveBuf.GetUpperBound(0) + 1) / channels2
                ' TrimLeft drops leading audio quieter than the threshold converted to dB. The
                ' frames removed are added at the destination rate: trimming a 44100-frame buffer
                ' to 14100 frames adds 30000 / 44100 ≈ 0.68 s. The cut point is marked only once a
                ' buffer keeps more than one Short. A fully quiet buffer is trimmed away and
                ' nothing is written for it.
                _NCTTransform.TrimLeft(waveBuf, _NCTTransform.PercentToDB(_AutoTopThreshold), 0)
                Dim newLength As Double = (waveBuf.GetUpperBound(0) + 1) / channels2
                Dim timeDiscarded As Double = originalLength - newLength
                AutoTopTimeDiscarded += TimeSpan.FromSeconds(timeDiscarded / tyDestination.AudioFormat.SampleRate)
                If UBound(waveBuf) > 0 Then
                    'have found the beginning of the audio
                    'so copy the trimmed buffer to the dest audio file
                    bAfterCutPoint = True
                End If
            End If
            If bAfterCutPoint Then  'if we are past the cut point, lets get on with it
                'Scale this buffer if level copy modifier is required and compress buffers and write to NCT file if required
                If (_Normalise AndAlso (m_sCurItemScaleFactor <> 100)) Then
                    ' Amplification happens only when normalising produced a factor other than
                    ' 100. It runs after trimming, so the threshold is compared against unscaled
                    ' levels.
                    _NCTTransform.Amplify(waveBuf, m_sCurItemScaleFactor)
                End If
                'first estimate the buffer size as if the data were resampled etc 
                lenAudioRead = CInt((waveBuf.GetUpperBound(0) + 1) / channels2)

                ' lenAudioRead, computed just above, is in destination frames, the same unit as
                ' lRetainedSamples in the comparison below.
                If lRetainedSamples > 0 Then 'If we are retaining a bit of the beginning of the audio file, then..
                    ' The previous file's tail is overlapped with the start of this buffer by
                    ' MixArrays, at MixVolume on both sides, and the returned array replaces
                    ' waveBuf.
                    If UBound(iArrRetained) > 0 Then 'first, lets mix in the retained audio into this segment
                        waveBuf = CType(_NCTTransform.MixArrays(waveBuf, _MixVolume, iArrRetained, _MixVolume), Short())
                    End If
                    ' If this buffer covered the whole retained tail, the tail is used up.
                    ' Otherwise the mixed-in Shorts are removed from its front: with 176400
                    ' retained Shorts and an 88200-Short buffer, the remaining 88200 move to index
                    ' 0 and the array shrinks to that size, so the next pass mixes from where this
                    ' one stopped.
                    If lenAudioRead >= lRetainedSamples Then 'if all the audio is now retained then clean up..
                        iArrRetained = Nothing
                        lRetainedSamples = 0
                    Else
                        Dim upperIarrFill As Integer = waveBuf.GetUpperBound(0) + 1
                        Dim upperIarrRemaining As Integer = iArrRetained.GetUpperBound(0) + 1 - upperIarrFill
                        Array.ConstrainedCopy(iArrRetained, upperIarrFill, iArrRetained, 0, upperIarrRemaining)
                        ReDim Preserve iArrRetained(upperIarrRemaining - 1)
                        'keep count on retained audio
                        lRetainedSamples = CInt((iArrRetained.GetUpperBound(0) + 1) / channels2)
                    End If
                End If

                ' Buffers in the held-back part go into iArrRetaining instead of the file and do
                ' not add to the destination totals. The first one replaces the placeholder
                ' through DuplicateArray, and later ones are appended after it. cnt tracks the
                ' held frames in destination channels.
                If bLastLoop Then 'If this is the last audio to be copied, then retain any audio required and mix with retained from previous audio
                    'we are retaining audio from this last audio to mix
                    'with the first audio of the next item added (if there is one)
                    'iArrRetaining holds retained audio ready to mix with the following audio
                    If cnt > 0 Then
                        Dim A As Integer = iArrRetaining.GetUpperBound(0) + 1
                        Dim B As Integer = waveBuf.GetUpperBound(0) + 1
                        ReDim Preserve iArrRetaining(B + A - 1)
                        Array.ConstrainedCopy(waveBuf, 0, iArrRetaining, A, B)
                    Else
                        iArrRetaining = _NCTTransform.DuplicateArray(waveBuf)
                    End If
                    cnt = CInt((iArrRetaining.GetUpperBound(0) + 1) / channels2)

                Else
                    ' Everything else is written and counted. fileLen is in destination frames, so
                    ' 88200 stereo Shorts at 44100 Hz add 44100 to TotalSamples and 1 s to Length.
                    If Not tyDestination.NCTFile Is Nothing Then
                        tyDestination.NCTFile.WriteFile(waveBuf)
                    End If
                    Dim fileLen As Integer = CInt((waveBuf.GetUpperBound(0) + 1) / channels2)
                    tyDestination.TotalSamples += fileLen
                    tyDestination.Length += TimeSpan.FromSeconds(fileLen / tyDestination.AudioFormat.SampleRate)
                End If  'endif last loop
            End If 'end if bAfterCutpoint
        Loop
        ' After a run that was not cancelled, the held-back tail becomes the new iArrRetained. Any
        ' part of the previous file's tail that this span was too short to use up is appended
        ' after it, so it is still written later. An exception in this step is ignored, and the
        ' method still returns its result.
        If Not cancelled Then 'copy any queued audio to the retained audio counter (if we are to retain audio)
            Try
                If cnt > 0 AndAlso Not iArrRetaining Is Nothing AndAlso UBound(iArrRetaining) >= 0 Then
                    If lRetainedSamples > 0 Then
                        Dim A As Integer = iArrRetaining.GetUpperBound(0) + 1
                        Dim B As Integer = iArrRetained.GetUpperBound(0) + 1
                        ReDim Preserve iArrRetaining(A + B - 1)
                        Array.ConstrainedCopy(iArrRetained, 0, iArrRetaining, A, B)
                    End If
                    iArrRetained = _NCTTransform.DuplicateArray(iArrRetaining)
                    'keep count on retained audio
                    lRetainedSamples = CInt((iArrRetained.GetUpperBound(0) + 1) / channels2)
                End If
            Catch ex As Exception
            End Try
        End If

        'cleanup after buffers
        If Not cancelled Then
            'if cancelled then - don't do anything with the audio
            RaiseEvent AddAudioProgressEvent(100, cancelled)
            RaiseEvent AddAudioEndEvent()
        End If
        waveBuf = Nothing
        bytBuf = Nothing
        ' Cancellation is recorded here only. The earlier cancel exits inside the scan and copy
        ' phases return Cancelled without updating _LastErrorCode.
        If cancelled Then
            _LastErrorCode = CopyResultEnum.Cancelled
        Else
            _LastErrorCode = CopyResultEnum.OK
        End If
        sMethod = "Finish AddFromFile:" & _LastErrorCode.ToString
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
        Return _LastErrorCode
    End Function

    ''' <summary>
    ''' Appends the whole file with nothing retained; -1 second for start and end means the full
    ''' source.
    ''' </summary>
    Public Function AddFile(ByVal filename As String) As CopyResultEnum
        Return AddFile(filename, TimeSpan.FromSeconds(-1), TimeSpan.FromSeconds(-1), TimeSpan.Zero)
    End Function
    ''' <summary>
    ''' Appends the whole file and holds back its last retainLastSecs to mix with the next file
    ''' added.
    ''' </summary>
    Public Function AddFile(ByVal filename As String, ByVal retainLastSecs As TimeSpan) As CopyResultEnum
        Return AddFile(filename, TimeSpan.FromSeconds(-1), TimeSpan.FromSeconds(-1), retainLastSecs)
    End Function
    ''' <summary>
    ''' Opens the source, appends the chosen span through AddFromFile, and closes the source on
    ''' every path after a successful open. OpenAudioFileRead returns zero on success, so any
    ''' nonzero value, whether a CopyResultEnum code or an error number, fails here. The source name
    ''' is written to the field directly, without a change notification, and is cleared only on
    ''' success.
    ''' </summary>
    Public Function AddFile(ByVal filename As String, ByVal startTime As TimeSpan, ByVal endTime As TimeSpan, ByVal retainLastSecs As TimeSpan) As CopyResultEnum
        Dim sMethod As String
        sMethod = "Start AddFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)
        'copies an audio file to the end of the current copy operation
        'Optional starttime and lengthis used to indicate only part of the file is to be copied
        'Optional retainlastsecs indicates that some (up to retainLastSecs long) of the audio file will be retained
        '   this allows overlaps between segments to be added.
        Dim tySource As New CopyFile()
        If Not ___BRGeneral.CheckFileExists(filename) Then
            _LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMethod = "Finish AddFile (SourceFile does not exist):" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If

        If tyDestination.NCTFile Is Nothing Then
            sMethod = "AddFile: NCTFile is nothing"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
            _LastErrorCode = CopyResultEnum.InvalidDestFile
            Return _LastErrorCode
        End If
        sMethod = "AddFile: calling OpenAudioFileRead"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        If OpenAudioFileRead(filename, tySource) Then
            _LastErrorCode = CopyResultEnum.OpenSourceFileFail
            sMethod = "Finish AddFile:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If
        _CurrentSourceFilename = filename

        Dim ret As CopyResultEnum
        sMethod = "AddFile: calling AddFromFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        ret = AddFromFile(tySource, startTime, endTime, retainLastSecs, False)
        If ret Then
            CloseAudioFile(tySource)
            _LastErrorCode = ret
            sMethod = "Finish AddFile:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If


        CloseAudioFile(tySource)
        _CurrentSourceFilename = ""
        _LastErrorCode = CopyResultEnum.OK
        sMethod = "Finish AddFile:" & _LastErrorCode.ToString
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
        Return _LastErrorCode

    End Function

    ''' <summary>
    ''' Adds uncompressed audio (PCM) data to a file
    ''' </summary>
    ''' <param name="samplesArray">array of Shorts containing audio</param>
    ''' <returns>Ok if successful, else reason for failure</returns>
    ''' <remarks>Does not resample (in effect, prescribes the audio) so, the sourcefile being copied to should be in the sample format as the sample provided (rate and channels)
    ''' Especially, note this should be used to copy hold noise.</remarks>
    Public Function AddSamples(ByVal samplesArray() As Short) As CopyResultEnum

        ' Writes the array exactly as given. No conversion, trimming, scaling or mixing with the
        ' retained tail happens; that tail is left for the next AddFile or for
        ' FinishDestAudioFile. Totals count frames by destination channels: 2000 stereo Shorts at
        ' 44100 Hz add 1000 frames, about 22.7 ms.
        With tyDestination
            If .NCTFile Is Nothing Then
                Return CopyResultEnum.InvalidDestFile
            End If

            Dim cancelled As Boolean = False
            RaiseEvent AddAudioStartEvent(cancelled)
            If cancelled Then
                Return CopyResultEnum.Cancelled
            End If
            .NCTFile.WriteFile(samplesArray)
            Dim fileLen As Integer = CInt((samplesArray.GetUpperBound(0) + 1) / .AudioFormat.Channels)
            tyDestination.TotalSamples += fileLen
            .Length += TimeSpan.FromSeconds(fileLen / .AudioFormat.SampleRate)

            ' A cancel from the progress handler arrives after the write, so the samples stay in
            ' the file.
            RaiseEvent AddAudioProgressEvent(100, cancelled)
            If cancelled Then
                Return CopyResultEnum.Cancelled
            End If

            RaiseEvent AddAudioEndEvent()
            Return CopyResultEnum.OK
        End With

    End Function

#End Region

    ''' <summary>
    ''' A tail still held from the last AddFile is written without mixing. CloseAudioFile then
    ''' refreshes Length and TotalSamples from the file before closing it, so DestinationLength
    ''' afterwards reads the file's reported duration. Clearing the published name tells
    ''' AbandonDestAudioFile there is nothing left to delete.
    ''' </summary>
    Public Sub FinishDestAudioFile()
        'this call finishes writing a file to the destination by
        'first writing any retained audio (at the end of the file)
        'and then closing the destination file

        If lRetainedSamples > 0 Then 'Write any retained audio
            If tyDestination.NCTFile IsNot Nothing Then tyDestination.NCTFile.WriteFile(iArrRetained)
            iArrRetained = Nothing
            lRetainedSamples = 0
        End If

        'close the destination file
        CloseAudioFile(tyDestination)
        CurrentDestinationFilename = ""

    End Sub

    ''' <summary>
    ''' The name is copied before FinishDestAudioFile clears it, and the file is closed before the
    ''' delete is attempted. A failed delete is ignored. With no published destination name, nothing
    ''' happens.
    ''' </summary>
    Public Sub AbandonDestAudioFile()
        'if an audio file is being copied to the destination, then it abandons it
        If _CurrentDestinationFilename <> "" Then 'check if a destination audio file has been copied to...
            Dim destFilename As String = _CurrentDestinationFilename
            FinishDestAudioFile()
            If ___BRGeneral.CheckFileExists(destFilename) Then
                Try
                    GeneralEx.DFSDelete(destFilename) 'if there is, then delete it
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub


#Region "COPY/CONVERT AUDIO FILE(S)"

    ''' <summary>
    ''' Creates a converter handle and starts converting the source into a new temporary WAV at the
    ''' requested rate and channel count with 16 bits. It polls the converter until it reports
    ''' error, converted or closed, then closes the handle. It returns the temp path on success, or
    ''' an empty string on any failure or cancel, showing a message box unless silentMode is set.
    ''' The caller deletes the temp file.
    ''' </summary>
    Private Function ConvertMFFileToWAV(ByVal SourceFile As String, ByVal sampleRate As Integer, ByVal numberChannels As Integer, ByVal silentMode As Boolean) As String
        Dim sMethod As String = String.Format("Source File '{0}'", If(SourceFile, ""))
        Const sCALLED_FUNC As String = "ConvertMFFileToWAV"
        ___BRDebug.EnterMethod2(DebugMode.Normal, sMethod, sCALLED_FUNC, "D:\Developer\Repos\Common5\Common5\Multimedia5\Audio\CopyAudioFile.vb", 1074)

        sMethod = String.Format("sampleRate: {0}, numberChannels:{1}", sampleRate, numberChannels)
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        Dim convHandle As Short
        Try
            sMethod = "Creating convertor"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
            ' A handle of zero or below means no connection. An exception while creating the
            ' handle is reported and also gives an empty result.
            convHandle = CShort(BRAudio5_API.CreateConvertor())
            If convHandle <= 0 Then
                If Not silentMode Then
                    MsgBox("The file '" & SourceFile & "' cannot be converted because the audio file converter couldn't open a connection to the Media Foundation Services", MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Exclamation)
                End If
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to open connection to the Media Foundation Services", sCALLED_FUNC, "D:\Developer\Repos\Common5\Common5\Multimedia5\Audio\CopyAudioFile.vb", 1088)
                Return ""
            End If
        Catch ex As Exception
            ___BRDebug.ReportError("opening a Media Foundation Convertor", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Exception", sCALLED_FUNC, "D:\Developer\Repos\Common5\Common5\Multimedia5\Audio\CopyAudioFile.vb", 1095)
            Return ""
        End Try


        ''''''''''''''''''''''''''''''''
        'and start the parrallel convertor
        Dim tempWavFile As String = ___BRGeneral.GetTempFilename("wav")
        Dim sMsg As String = "Pre-Converting file '" & IO.Path.GetFileName(SourceFile)
        Dim bDidCancel As Boolean
        ' Only this start event can cancel; once conversion has begun, the ByRef flag is no longer
        ' consulted.
        RaiseEvent ScanAudioStartEvent(bDidCancel)

        If bDidCancel Then
            BRAudio5_API.CloseConvertor(convHandle)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Cancelled", sCALLED_FUNC, "D:\Developer\Repos\Common5\Common5\Multimedia5\Audio\CopyAudioFile.vb", 1108)
            Return ""
        End If
        sMethod = "calling BRAUD5_ConvertFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        Dim convCode As BRAudio5_API.enAACConvertorErrors = CType(BRAudio5_API.ConvertFile(convHandle, SourceFile, tempWavFile, 0, sampleRate, 16, CType(numberChannels, Int16)), BRAudio5_API.enAACConvertorErrors)
        sMethod = String.Format("convertFile return code '{0}'", convCode.ToString)
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)

        If convCode <> BRAudio5_API.enAACConvertorErrors.BR_NO_ERRORS Then
            ' Every error code takes the same path: the message, closing the handle and an empty
            ' result.
            Select Case convCode
                Case BRAudio5_API.enAACConvertorErrors.BR_IO_ERROR
                Case BRAudio5_API.enAACConvertorErrors.BR_UNKNOWN_ERROR
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_CHANNELS
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_SAMPLERATE
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_FREQUENCY
                Case BRAudio5_API.enAACConvertorErrors.BR_UNSUPPORTED_FORMAT
                Case BRAudio5_API.enAACConvertorErrors.BR_INVALID_CONVERTOR
                Case BRAudio5_API.enAACConvertorErrors.BR_NO_CONVERTORS_AVAILABLE
            End Select
            If Not silentMode Then
                MsgBox("The file '" & SourceFile & "' cannot be imported because it could not be converted to a temporary WAV file '" & tempWavFile & "'", MsgBoxStyle.Exclamation Or MsgBoxStyle.ApplicationModal)
            End If
            BRAudio5_API.CloseConvertor(convHandle)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "cannot be imported because it could not be converted to a temporary WAV file (1)", sCALLED_FUNC, "D:\Developer\Repos\Common5\Common5\Multimedia5\Audio\CopyAudioFile.vb", 1150)
            Return ""
        End If

        'convertor Is running
        sMethod = "Starting process loop"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        Dim state As BRAudio5_API.enAACConvertorState
        Dim percentDone As Double
        ' Polls the state with no delay between calls. Progress is clamped to 0..100 and passed
        ' with a literal False cancel flag, so handlers cannot stop the conversion from here.
        Do
            BRAudio5_API.GetState(convHandle, state)
            Select Case state
                Case BRAudio5_API.enAACConvertorState.acsConverting
                    BRAudio5_API.GetProgress(convHandle, percentDone)
                    RaiseEvent ScanAudioProgressEvent(CSng(ModGeneral.ToRange(percentDone, 0, 100)), False)
                Case BRAudio5_API.enAACConvertorState.acsError, BRAudio5_API.enAACConvertorState.acsConverted, BRAudio5_API.enAACConvertorState.acsClosed
                    Exit Do
            End Select
        Loop
        sMethod = "Conversion loop completed."
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)


        RaiseEvent ScanAudioEndEvent()

        ' Converted and closed both count as success; only the error state gives an empty path.
        If state = BRAudio5_API.enAACConvertorState.acsError Then
            If Not silentMode Then
                MsgBox("The file '" & SourceFile & "' cannot be imported because it could not be converted to a temporary WAV file '" & tempWavFile & "'", MsgBoxStyle.Exclamation Or MsgBoxStyle.ApplicationModal)
            End If
            BRAudio5_API.CloseConvertor(convHandle)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "cannot be imported because it could not be converted to a temporary WAV file (2)", sCALLED_FUNC, "D:\Developer\Repos\Common5\Common5\Multimedia5\Audio\CopyAudioFile.vb", 1194)
            Return ""
        End If
        sMethod = "Closing Convertor"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        BRAudio5_API.CloseConvertor(convHandle)
        convHandle = 0 'clean up

        'carry on with GetFile info on the new WAV file
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning " & If(tempWavFile, ""), sCALLED_FUNC, "D:\Developer\Repos\Common5\Common5\Multimedia5\Audio\CopyAudioFile.vb", 1203)
        Return tempWavFile
    End Function


    ''' <summary>
    ''' Checks the source, refuses a WMA destination, pre-converts through Media Foundation when
    ''' needed, opens the source and completes the destination format from it. It then creates the
    ''' destination in the shared record, appends the span with nothing retained, closes both files,
    ''' optionally copies tags and deletes any temp WAV. Failures after the destination is created
    ''' close the source and remove the temp file.
    ''' </summary>
    Public Function CopyAudioFile(sourceFilename As String, destFilename As String, Optional params As CopyAudioFileParams = Nothing, Optional silentMode As Boolean = False) As CopyResultEnum
        'sourcefilename is opened using the readsize at the start system
        'time sent in parameters is the time within the audio to start copying at, lenTime is how much audio to copy to the destination
        'which is create using parameters in createparams
        'If there are multiple calls of addfile up to createfile then these are merged with the previous values held in _MergeLengthMSecs which
        'can be cleared using clearfiles.
        Dim sMethod As String
        sMethod = "Start CopyAudioFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)
        If Not ___BRGeneral.CheckFileExists(sourceFilename) Then
            _LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMethod = "Finish CopyAudioFile:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If
        If params Is Nothing Then
            params = New CopyAudioFileParams()
        End If

        Dim tySource As New CopyFile()

        With params
            Dim newSourceFilePath As String = ""
            ' A WMA destination is refused before any work, including pre-conversion, because
            ' OpenDstAudioFile cannot create WMA files.
            If Not .DestinationFormat Is Nothing AndAlso .DestinationFormat.FormatType = AudioFormat.FormatTypeEnum.Wma Then
                _LastErrorCode = CopyResultEnum.InvalidDestinationFormat    'shouldn't happen, but ...
                sMethod = "Exit CopyAudioFile, WMA not supported:" & _LastErrorCode.ToString
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return _LastErrorCode
            End If

            sMethod = "CopyAudioFile: About to call OpenAudioFileRead"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
            Dim fNameForOpening As String = sourceFilename
            ' Sources that need Media Foundation become a temporary WAV first. The conversion uses
            ' the requested rate and channels, or an AudioFormat built with its defaults when none
            ' was given. Without a destination format, the output type follows the source file's
            ' extension, and a bitrate of 256 is filled in for MP3 when the new format's bitrate
            ' is zero.
            If MultimediaApi.DoesAudioFileNeedMfConversion(sourceFilename) Then
                Dim mf_format As AudioFormat = .DestinationFormat
                If mf_format Is Nothing Then mf_format = New AudioFormat()
                newSourceFilePath = ConvertMFFileToWAV(sourceFilename, CInt(mf_format.SampleRate), CInt(mf_format.Channels), silentMode)
                sMethod = String.Format("ConvertFMFile returned: '{0}'", If(newSourceFilePath, ""))
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)

                If newSourceFilePath = "" Then
                    _LastErrorCode = CopyResultEnum.InvalidSourceFile   'no audio file
                    ___BRDebug.ExitMethod(CType(5, DebugMode), "Media foundation failed to process source file")
                    Return _LastErrorCode
                End If

                fNameForOpening = newSourceFilePath

                If .DestinationFormat Is Nothing Then
                    Dim fType As AudioFormat.FormatTypeEnum = AudioFormat.GetAudioFormatTypeFromFileExtension(sourceFilename)
                    .DestinationFormat = New AudioFormat(fType, mf_format.SampleRate, mf_format.Channels)
                    If fType = AudioFormat.FormatTypeEnum.Mp3 And .DestinationFormat.BitRate = 0 Then .DestinationFormat.BitRate = 256
                End If

            End If


            ' Reads come from the temp WAV when one was made, but the original name is reported as
            ' the current source.
            Dim copy_r = OpenAudioFileRead(fNameForOpening, tySource)
            If copy_r <> CopyResultEnum.OK Then
                _LastErrorCode = CopyResultEnum.OpenSourceFileFail
                DeleteTempFile(newSourceFilePath)
                sMethod = "Finish CopyAudioFile:" & _LastErrorCode.ToString
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return _LastErrorCode
            End If

            _CurrentSourceFilename = sourceFilename
            ' With no requested format, the destination copies the source's format. A WMA source
            ' is refused here because a WMA destination cannot be opened.
            If .DestinationFormat Is Nothing Then
                .DestinationFormat = tySource.AudioFormat.GetCopy()
                If .DestinationFormat.FormatType = AudioFormat.FormatTypeEnum.Wma Then  'shouldn't happen, but ...
                    _LastErrorCode = CopyResultEnum.InvalidDestinationFormat
                    CloseAudioFile(tySource)
                    _CurrentSourceFilename = ""
                    sMethod = "Finish CopyAudioFile : WMA to WMA Copy not supported"
                    ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                    Return _LastErrorCode
                End If
            End If

            'fill in missing format data
            With .DestinationFormat
                ' A channel count or sample rate of zero or below, a missing WAV format tag, or a
                ' zero bitrate for compressed types is taken from the source. A format that
                ' supplies only FormatType therefore yields a file of that type matching the
                ' source.
                If CInt(.Channels) <= 0 Then
                    .Channels = tySource.AudioFormat.Channels
                End If
                If CInt(.SampleRate) <= 0 Then .SampleRate = tySource.AudioFormat.SampleRate
                If .FormatType = AudioFormat.FormatTypeEnum.Wav Then
                    If CInt(.WavFormatTag) <= 0 Then
                        .WavFormatTag = tySource.AudioFormat.WavFormatTag
                    End If
                Else
                    If .BitRate = 0 Then
                        .BitRate = tySource.AudioFormat.BitRate
                    End If
                End If
            End With
            sMethod = "CopyAudioFile : Creating dest file"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
            Dim cparams As New CreateDestFileParams
            cparams.DestinationFormat = .DestinationFormat
            cparams.DestFileAttributes = .DestFileAttributes
            Dim ret As CopyResultEnum
            ' CreateDstFile writes into the shared destination record. If it fails, the source is
            ' closed and the temp file removed, so nothing is left open.
            ret = CreateDstFile(destFilename, cparams, tyDestination, silentMode)
            If ret Then
                CloseAudioFile(tySource)
                _CurrentSourceFilename = ""
                _LastErrorCode = ret
                DeleteTempFile(newSourceFilePath)
                sMethod = "Finish CopyAudioFile : Error creating dest file"
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return _LastErrorCode
            End If
            sMethod = "CopyAudioFile : About to call AddFromFile"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
            ' Passing Nothing for the TimeSpan gives TimeSpan.Zero, so nothing of this file is
            ' held back. The cancel flag starts false.
            ret = AddFromFile(tySource, .StartTime, .EndTime, Nothing, False) 'pass cancel = false
            If ret Then
                CloseAudioFile(tySource)
                _CurrentSourceFilename = ""
                ' AbandonDestAudioFile closes and deletes the half-written destination; it can
                ' find the file because CreateDstFile published its name.
                AbandonDestAudioFile()
                CurrentDestinationFilename = ""
                _LastErrorCode = ret

                DeleteTempFile(newSourceFilePath)
                sMethod = "Finish CopyAudioFile:AddFromFile failed:" & _LastErrorCode.ToString
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return _LastErrorCode
            End If
            'close source file
            CloseAudioFile(tySource)
            ' Both files are closed before tags are copied. The tag step still reads the source
            ' and destination names, which are cleared only afterwards, and any exception from it
            ' is ignored.
            CloseAudioFile(tyDestination)

            If .CopyTags Then
                Try
                    Dim atag As New AudioInformation2
                    atag.GetAudioInformation(_CurrentSourceFilename)
                    atag.SetAudioInformation(_CurrentDestinationFilename)
                Catch ex As Exception
                End Try
            End If

            CurrentSourceFilename = ""
            CurrentDestinationFilename = ""

            'a wav file converted by media foundation is deleted from disk (as its no longer needed)
            DeleteTempFile(newSourceFilePath)

        End With

        _LastErrorCode = CopyResultEnum.OK
        sMethod = "Finish CopyAudioFile:" & _LastErrorCode.ToString
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)

        Return _LastErrorCode

    End Function
    ''' <summary>
    ''' Skips an empty or Nothing path, since Nothing compares equal to an empty string in VB. A
    ''' failed delete is reported without a message box.
    ''' </summary>
    Private Sub DeleteTempFile(ByVal path As String)
        If path > "" Then
            Try
                GeneralEx.DFSDelete(path)
            Catch ex As Exception
                ___BRDebug.ReportError("removing the Media Foundation temporary file '" & path & "'", ex, True)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns an Integer rather than a CopyResultEnum: 0 from Return Nothing on success,
    ''' InvalidSourceFile when the file is missing or its format cannot be read, or the raw error
    ''' number when opening fails. On Error Resume Next lets the open failure be checked through
    ''' Err.Number instead of surfacing as an exception. On success the record holds the open
    ''' AudioFile2, its format, its length and its frame count.
    ''' </summary>
    Private Function OpenAudioFileRead(ByVal filename As String, ByRef tyFile As CopyFile) As Integer
        'opens the file using readsize 
        'if successful then filehandle holds the the address of the file
        'else filehandle returns zero
        'the source file name is also returned
        'the NCT file pointer is also created
        'the Audio information is also returned.

        Dim sMethod As String = "Start OpenAudioFileRead"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)

        If Not ___BRGeneral.CheckFileExists(filename) Then Return CopyResultEnum.InvalidSourceFile

        On Error Resume Next

        tyFile.AudioFormat = AudioFormat.ReadFromAudioFile(filename)
        If tyFile.AudioFormat Is Nothing Then
            sMethod = "Finish OpenAudioFileRead:ReadFromAudioFile failed:" & Err.Description
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return CopyResultEnum.InvalidSourceFile
        End If
        tyFile.NCTFile = New AudioFile2
        tyFile.NCTFile.OpenFile(filename, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, FlagOpen.READ)
        If Err.Number <> 0 Then
            tyFile.NCTFile = Nothing
            sMethod = "Finish OpenAudioFileRead:OPenFile failed:" & Err.Description
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return Err.Number
        End If
        With tyFile
            'Set the length of the file here
            .Length = TimeSpan.FromMilliseconds(.NCTFile.Duration)
            ' Length comes from Duration in milliseconds. nSamples is the frame count that the -1
            ' end sentinel maps to in AddFromFile.
            .TotalSamples = .NCTFile.nSamples
        End With

        On Error GoTo 0
        sMethod = "Finish OpenAudioFileRead"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)

        Return Nothing
    End Function

    ''' <summary>
    ''' Prepares and creates the destination AudioFile2 in the caller's record. An existing file is
    ''' deleted first (a file length of 0 or more means it exists), and a failed delete returns its
    ''' own code. The encoder is chosen from FormatType. The array format is set both before and
    ''' after CreateFile. The record's totals are zeroed because later writes accumulate into them.
    ''' </summary>
    Private Function OpenDstAudioFile(ByVal filename As String, ByRef destinationFile As CopyFile, ByRef DestFileAttributes As IO.FileAttributes, ByRef SilentMode As Boolean) As CopyResultEnum
        Dim sMethod As String
        sMethod = "Start OpenDstAudioFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)

        If ___BRGeneral.GetFileLength(filename) >= 0 Then 'if the file exists then try to delete it
            Try
                GeneralEx.DFSDelete(filename)
            Catch ex As Exception
                ___BRDebug.ReportError("deleting the destination file" & filename, ex, SilentMode)
                sMethod = "Failed"
                ___BRDebug.ExitMethod(sMethod)
                Return CopyResultEnum.DelExistingDestFileFail
            End Try
        End If

        If destinationFile.AudioFormat.FormatType = AudioFormat.FormatTypeEnum.Wma Then
            sMethod = "Finish OpenDstAudioFile:WMA File not supported"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return CopyResultEnum.OpenDestFileFail
        End If

        Dim WaveType As PSqAUDIOFILE2Lib.FormatTypeConstants
        destinationFile.NCTFile = New AudioFile2
        If destinationFile.NCTFile Is Nothing Then
            sMethod = "OpenDstAudioFile Error (" & Err.Description & ") NCTFile is nothing"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        Else
            sMethod = "OpenDstAudioFile : NCTFile created"
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        End If
        Select Case destinationFile.AudioFormat.FormatType
            Case AudioFormat.FormatTypeEnum.Wav
                WaveType = PSqAUDIOFILE2Lib.FormatTypeConstants.WAV
                ' IMA ADPCM is set up by writing a sample file in the wanted format with
                ' CreateAudioFile and copying its format with SetFormatLikeSample. The sample file
                ' is then deleted, and errors from that delete are ignored.
                If destinationFile.AudioFormat.WavFormatTag = AudioFormat.WavFormatTagsEnum.IMA_ADPCM Then
                    Dim adpcmSampleFileName As String = ___BRGeneral.GetTempFilename("WAV") 'There is a glitch in the NCT library when working with ADPCM audio files, so to overcome this problem we create an actual wav file from the audio file properties
                    If Not Multimedia5Shared.CreateAudioFile(adpcmSampleFileName, destinationFile.AudioFormat, SilentMode) Then
                        destinationFile.NCTFile = Nothing
                        Return CopyResultEnum.OpenDestFileFail
                    End If
                    destinationFile.NCTFile.SetFormatLikeSample(adpcmSampleFileName)

                    Try
                        GeneralEx.DFSDelete(adpcmSampleFileName)
                    Catch ex As Exception
                    End Try
                Else
                    destinationFile.NCTFile.SetFormatPCM(CType(destinationFile.AudioFormat.SampleRate, PSqAUDIOFILE2Lib.FrequencyConstants), CType(destinationFile.AudioFormat.Channels, PSqAUDIOFILE2Lib.ChannelsConstants), CType(destinationFile.AudioFormat.BitsPerSample, PSqAUDIOFILE2Lib.BitsPerSampleConstants))
                End If
            Case AudioFormat.FormatTypeEnum.Mp2
                WaveType = PSqAUDIOFILE2Lib.FormatTypeConstants.MP2
                destinationFile.NCTFile.SetFormatMP2(CType(destinationFile.AudioFormat.SampleRate, PSqAUDIOFILE2Lib.FrequencyConstants), CType(destinationFile.AudioFormat.BitRate, PSqAUDIOFILE2Lib.BitrateConstants), CType(destinationFile.AudioFormat.Channels, PSqAUDIOFILE2Lib.ChannelsConstants))
            Case AudioFormat.FormatTypeEnum.Mp3
                WaveType = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3
                Dim LameSet As New AudioFile2LameEnc
                LameSet.Bitrate = CType(destinationFile.AudioFormat.BitRate, PSqAUDIOFILE2Lib.BitrateConstants) 'LAME Header
                LameSet.Channels = CType(destinationFile.AudioFormat.Channels, PSqAUDIOFILE2Lib.ChannelsConstants) 'LAME Header
                LameSet.Frequency = CType(destinationFile.AudioFormat.SampleRate, PSqAUDIOFILE2Lib.FrequencyConstants)

                ' MP3 settings go in as a settings object carrying the bitrate, channels and
                ' frequency taken from the format.
                destinationFile.NCTFile.SetFormatMP3Ex(LameSet)
                LameSet = Nothing
            Case AudioFormat.FormatTypeEnum.Ogg
                WaveType = PSqAUDIOFILE2Lib.FormatTypeConstants.OGG
                destinationFile.NCTFile.SetFormatOggVorbis(CType(destinationFile.AudioFormat.SampleRate, PSqAUDIOFILE2Lib.FrequencyConstants), CType(destinationFile.AudioFormat.Channels, PSqAUDIOFILE2Lib.ChannelsConstants), CType(destinationFile.AudioFormat.BitRate, PSqAUDIOFILE2Lib.BitrateConstants), PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, -1)
        End Select
        destinationFile.NCTFile.SetFormatArray(CType(destinationFile.AudioFormat.SampleRate, PSqAUDIOFILE2Lib.FrequencyConstants), CType(destinationFile.AudioFormat.Channels, PSqAUDIOFILE2Lib.ChannelsConstants))
        sMethod = "OpenDstAudioFile:About to create file:" & filename
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        Try
            destinationFile.NCTFile.CreateFile(filename, WaveType)

            ' CreateFile can signal failure through a nonzero LastErrorNum or by throwing. Both
            ' paths clear the record's file, so callers see no open destination.
            If destinationFile.NCTFile.LastErrorNum Then
                sMethod = ("Finish OpenDstAudioFile:Create NCT File error: lasterrornum:(" & destinationFile.NCTFile.LastErrorNum & ") err.description:(" & Err.Description & ")")
                destinationFile.NCTFile = Nothing
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return CopyResultEnum.OpenDestFileFail
            End If
        Catch ex As Exception
            destinationFile.NCTFile = Nothing
            ___BRDebug.ReportError("creating a file", ex, SilentMode)
            sMethod = "Failed to create file"
            ___BRDebug.ExitMethod(sMethod)
            Return CopyResultEnum.OpenDestFileFail
        End Try
        sMethod = "About to SetFormatArray (2)"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        destinationFile.NCTFile.SetFormatArray(CType(destinationFile.AudioFormat.SampleRate, PSqAUDIOFILE2Lib.FrequencyConstants), CType(destinationFile.AudioFormat.Channels, PSqAUDIOFILE2Lib.ChannelsConstants))
        sMethod = "Have set SetFormatArray (2)"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        destinationFile.Length = TimeSpan.Zero
        destinationFile.TotalSamples = 0
        sMethod = "About to set file attributes"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.None)
        ' Attributes are applied only when they differ from Normal, after the file exists, and
        ' failures are ignored.
        If DestFileAttributes <> IO.FileAttributes.Normal Then
            Try
                System.IO.File.SetAttributes(filename, DestFileAttributes)
            Catch ex As Exception
            End Try
        End If

        sMethod = "Finish OpenDstAudioFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)

        Return CopyResultEnum.OK

    End Function
    ''' <summary>
    ''' Before closing, Length and TotalSamples are refreshed from the file's Duration (in
    ''' milliseconds) and nSamples, so the record shows what the file reports rather than the
    ''' running totals. A record with no open file is left untouched, so a second call does nothing.
    ''' </summary>
    Private Sub CloseAudioFile(ByRef tyFile As CopyFile)
        'closes an audio file
        Dim sMethod As String
        sMethod = "Start CloseAudioFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)

        With tyFile
            If Not .NCTFile Is Nothing Then
                .Length = TimeSpan.FromMilliseconds(.NCTFile.Duration)
                .TotalSamples = .NCTFile.nSamples
                .NCTFile.CloseFile()
                .NCTFile = Nothing
            End If
        End With
        sMethod = "Finish CloseAudioFile"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
    End Sub
#End Region
#Region "AUTO TOP AND TAIL SEARCHES"
    ''' <summary>
    ''' Searches the whole file backwards from its end.
    ''' </summary>
    Public Function AutoFindExtro(ByVal filename As String, ByVal extroThresholdPerc As Single, ByRef returnExtroPosition As TimeSpan) As CopyResultEnum
        Return AutoFindExtro(filename, TimeSpan.FromSeconds(-1), extroThresholdPerc, returnExtroPosition)
    End Function
    ''' <summary>
    ''' Scans backwards from findBackwardsFrom, where a negative value means the end, in 10-second
    ''' chunks, trimming trailing audio below the threshold from each chunk. The first chunk that
    ''' still has audio gives the position where the quiet audio begins. returnExtroPosition stays
    ''' at -1 second when no chunk rises above the threshold or the call fails.
    ''' </summary>
    Public Function AutoFindExtro(ByVal filename As String, ByVal findBackwardsFrom As TimeSpan, ByVal extroThresholdPerc As Single, ByRef returnExtroPosition As TimeSpan) As CopyResultEnum

        Dim tySource As New CopyFile()
        Dim stStopTime As TimeSpan
        Dim stLookBackTime As TimeSpan
        Dim stSample As Integer
        Dim fromSample As Integer
        Dim toSample As Integer
        Dim scanSize As Integer
        Dim channels As Short
        Dim readTotal As Integer
        Dim lastReadSize As Integer
        Dim scanBuf() As Short
        Dim samplesRead As Integer
        Dim cancelled As Boolean = False

        Dim lastreported As Short = -1
        Dim sMethod As String
        sMethod = "Start AutoFindExtro"
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Indent)
        returnExtroPosition = TimeSpan.FromSeconds(-1)
        If Not ___BRGeneral.CheckFileExists(filename) Then
            _LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMethod = "Finish AutoFindExtro:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If
        If OpenAudioFileRead(filename, tySource) <> CopyResultEnum.OK Then
            _LastErrorCode = CopyResultEnum.OpenSourceFileFail
            sMethod = "Finish AutoFindExtro:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If

        If tySource.NCTFile Is Nothing Then
            _LastErrorCode = CopyResultEnum.InvalidSourceFile
            sMethod = "Finish AutoFindExtro:" & _LastErrorCode.ToString
            ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
            Return _LastErrorCode
        End If

        With tySource.AudioFormat
            stStopTime = TimeSpan.Zero
            stSample = 0
            If findBackwardsFrom < TimeSpan.Zero Then
                stLookBackTime = tySource.Length
                fromSample = tySource.TotalSamples
            Else
                ' A position past the end is capped at the length and converted to a sample index
                ' at the source rate.
                stLookBackTime = ModGeneral.Min(findBackwardsFrom, tySource.Length)
                fromSample = CInt(stLookBackTime.TotalSeconds * tySource.AudioFormat.SampleRate)
            End If
            If stSample > fromSample Then
                _LastErrorCode = CopyResultEnum.StartLaterThanEnd
                sMethod = "Finish AutoFindExtro:" & _LastErrorCode.ToString
                ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)
                Return _LastErrorCode
            End If
            scanSize = fromSample - stSample
            channels = CShort(.Channels)
        End With


        'assign buffer for analysing dB levels at the end of audio
        With _NCTTransform
            .ArrayChannels = tySource.AudioFormat.Channels
            .ArrayFrequency = tySource.AudioFormat.SampleRate

            RaiseEvent ScanAudioStartEvent(cancelled)
            If Not cancelled Then

                With tySource
                    readTotal = 0
                    '10 sec intervals
                    Const cnSecToCheck As Integer = 10 'How many seconds to check from the end of the audio
                    toSample = fromSample
                    Do While readTotal < scanSize

                        Dim percDone As Short = CShort(ModGeneral.ToRange(100 * ((readTotal / scanSize)), 0, 100))
                        If percDone <> lastreported Then
                            RaiseEvent ScanAudioProgressEvent(percDone, cancelled)
                            If cancelled Then
                                Exit Do
                            End If
                            lastreported = percDone
                        End If


                        lastReadSize = CInt(.AudioFormat.SampleRate * cnSecToCheck) '10s

                        If readTotal + lastReadSize > scanSize Then
                            'have gone back too far
                            lastReadSize = CInt(scanSize - readTotal)
                        End If
                        If lastReadSize <= 0 Then  'if no more data is expected then break out of addfromfile loop
                            Exit Do
                        End If
                        ' toSample moves back one chunk per pass, and the seek is clamped at 0.
                        ' For 60 s at 44100 Hz, the first chunk starts at 2646000 − 441000 =
                        ' 2205000.
                        toSample -= lastReadSize

                        'Setup file for reading all audio data
                        .NCTFile.SeekFile(ModGeneral.Max(toSample, 0), FileSeekConstants.BEGIN_POS)
                        scanBuf = CType(.NCTFile.ReadFile(lastReadSize), Short())

                        ' A read of one Short or fewer ends the search without setting a position.
                        If UBound(scanBuf) <= 0 Then Exit Do
                        samplesRead = CInt((scanBuf.GetUpperBound(0) + 1) / channels)
                        readTotal += samplesRead

                        _NCTTransform.TrimRight(scanBuf, _NCTTransform.PercentToDB(extroThresholdPerc), 0)

                        'back count until the begining of the quiet audio is reached
                        If UBound(scanBuf) > 0 Then
                            'have found the backmost border
                            samplesRead = CInt((scanBuf.GetUpperBound(0) + 1) / channels)
                            ' The position is the chunk's start (scanSize − readTotal) plus the
                            ' frames left after trimming. If the first chunk is trimmed to 300000
                            ' frames, that is 2646000 − 441000 + 300000 = 2505000 frames, about
                            ' 56.8 s.
                            samplesRead = scanSize - readTotal + samplesRead
                            returnExtroPosition = TimeSpan.FromSeconds(samplesRead / .AudioFormat.SampleRate)
                            Exit Do
                        End If
                    Loop
                End With
                If Not cancelled Then
                    RaiseEvent ScanAudioProgressEvent(100, cancelled)
                    RaiseEvent ScanAudioEndEvent()
                End If
            End If
        End With
        scanBuf = Nothing
        CloseAudioFile(tySource)
        If cancelled Then
            _LastErrorCode = CopyResultEnum.Cancelled
        Else
            _LastErrorCode = CopyResultEnum.OK
        End If
        sMethod = "Finish AutoFindExtro:" & _LastErrorCode.ToString
        ___BRDebug.Append(sMethod, DebugMode.Normal, DebugIndent.Outdent)

        Return _LastErrorCode

    End Function

#End Region
#Region "MISCELLANEOUS FUNCTIONS"
    ''' <summary>
    ''' Cancelled has no case of its own and falls to the last branch, which gives "Unknown problem,
    ''' the code was -14".
    ''' </summary>
    Public Function GetLastErrorDescription() As String
        'returns text description of the last error code
        Select Case _LastErrorCode
            Case CopyResultEnum.OK
                Return "No problem"
            Case CopyResultEnum.InvalidSourceFile
                Return "The source file was invalid"
            Case CopyResultEnum.InvalidDestFile
                Return "The destination file was invalid"
            Case CopyResultEnum.InvalidSamplerate
                Return "The sample rate was invalid"
            Case CopyResultEnum.InvalidChannels
                Return "The number of channels was invalid"
            Case CopyResultEnum.OpenSourceFileFail
                Return "The source file could not be opened"
            Case CopyResultEnum.InvalidStartTime
                Return "The Start Position in the source file was invalid"
            Case CopyResultEnum.InvalidEndTime
                Return "The End Position in the source file was invalid"
            Case CopyResultEnum.StartLaterThanEnd
                Return "The Start Position was after the End Position"
            Case CopyResultEnum.InitCompressionFail
                Return "SmoothCompress could not load"
            Case CopyResultEnum.OpenDestFileFail
                Return "The destination file could not be created"
            Case CopyResultEnum.DelExistingDestFileFail
                Return "The existing destination file could not be deleted"
            Case CopyResultEnum.NoDestFileFormat
                Return "No Destination Audio Format was supplied"
            Case CopyResultEnum.InvalidDestinationFormat
                Return "The Destination Audio Format Type was invalid"
            Case CopyResultEnum.InvalidRetainTime
                Return "The amount of audio to retain was invalid"
            Case Else
                Return "Unknown problem, the code was " & _LastErrorCode
        End Select
    End Function

#End Region
End Class
End Namespace
