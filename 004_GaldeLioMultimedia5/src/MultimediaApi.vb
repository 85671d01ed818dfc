' Declares winmm calls and structures for wave devices, and wraps them to read device names and to
' count devices whose capability bits cover a sample rate and channel count. It also adds helpers
' for media types, file dialog filters, byte and time conversion, and audio levels. The device
' counters build a mask from the AudioFormat enums, query each device index in turn, and test the
' device's dwFormats bits against the mask. GetMediaTypeFromFileExtension falls back on
' DoesAudioFileNeedMfConversion, which may read a registry value and the file's own format.
' GetFormatFilter builds on GetAudioFormatName and recurses over the format enum. The module keeps
' no state of its own, and the level scanner keeps its running peaks in the caller's ByRef
' variables.
Imports System.Runtime.InteropServices
Imports GaldeLio.Multimedia5

Public Module MultimediaApi
#Region "Definitions"
    Public Const WAVE_MAPPER As Integer = -1

    ''' <summary>
    ''' The layout and string marshalling must match the native capability record. CharSet.Auto
    ''' pairs with the Auto declares below, so the chosen entry point and the width of szPname
    ''' agree.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, Charset:=CharSet.Auto)>
    Public Structure WAVEOUTCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved As Short
        Public dwSupport As Integer
    End Structure

    ''' <summary>
    ''' Like WAVEOUTCAPS but without dwSupport. The size passed to waveInGetDevCaps comes from
    ''' Marshal.SizeOf, so these fields fix that size.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, Charset:=CharSet.Auto)>
    Public Structure WAVEINCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved As Short
    End Structure

    ''' <summary>
    ''' Each stereo bit is exactly twice its mono bit, e.g. &amp;H400 and &amp;H800. The device
    ''' search relies on this when it multiplies a mono bit by the channel value.
    ''' </summary>
    Public Enum WaveFormatsEnum
        WAVE_INVALIDFORMAT = &H0      'invalid format
        WAVE_FORMAT_1M16 = &H4      '11.025 kHz mono 16-bit
        WAVE_FORMAT_1S16 = &H8      '11.025 kHz stereo 16-bit
        WAVE_FORMAT_2M16 = &H40      '22.05 kHz mono 16-bit
        WAVE_FORMAT_2S16 = &H80      '22.05 kHz stereo 16-bit
        WAVE_FORMAT_4M16 = &H400     '44.1 kHz mono 16-bit
        WAVE_FORMAT_4S16 = &H800     '44.1 kHz stereo 16-bit
        WAVE_FORMAT_48M16 = &H4000    '48.0 kHz mono 16-bit
        WAVE_FORMAT_48S16 = &H8000    '48.0 kHz stereo 16-bit
        WAVE_FORMAT_96M16 = &H40000   '96.0 kHz mono 16-bit
        WAVE_FORMAT_96S16 = &H80000   '96.0 kHz stereo 16-bit
    End Enum

    ''' <summary>
    ''' The wrappers below only check for zero, which is MMSYSERR_NOERROR. Any other code is treated
    ''' as a failure.
    ''' </summary>
    Public Enum MMSYSERREnum
        MMSYSERR_BASE = 0
        MMSYSERR_NOERROR = 0                     '/* no error */
        MMSYSERR_ERROR = (MMSYSERR_BASE + 1)      '/* unspecified error */
        MMSYSERR_BADDEVICEID = (MMSYSERR_BASE + 2)      '/* device ID out of range */
        MMSYSERR_NOTENABLED = (MMSYSERR_BASE + 3)      '/* driver failed enable */
        MMSYSERR_ALLOCATED = (MMSYSERR_BASE + 4)      '/* device already allocated */
        MMSYSERR_INVALHANDLE = (MMSYSERR_BASE + 5)      '/* device handle is invalid */
        MMSYSERR_NODRIVER = (MMSYSERR_BASE + 6)      '/* no device driver present */
        MMSYSERR_NOMEM = (MMSYSERR_BASE + 7)      '/* memory allocation error */
        MMSYSERR_NOTSUPPORTED = (MMSYSERR_BASE + 8)      '/* function isn't supported */
        MMSYSERR_BADERRNUM = (MMSYSERR_BASE + 9)      '/* error value out of range */
        MMSYSERR_INVALFLAG = (MMSYSERR_BASE + 10)     '/* invalid flag passed */
        MMSYSERR_INVALPARAM = (MMSYSERR_BASE + 11)     '/* invalid parameter passed */
        MMSYSERR_HANDLEBUSY = (MMSYSERR_BASE + 12)     '/* handle being used */
        MMSYSERR_INVALIDALIAS = (MMSYSERR_BASE + 13)    '/* specified alias not found */
        MMSYSERR_LASTERROR = (MMSYSERR_BASE + 13)
    End Enum

    ''' <summary>
    ''' None, Audio, AudioFormat and Video share the values of Unknown, AudioFile and VideoFile, so
    ''' a comparison matches under either name.
    ''' </summary>
    Public Enum MediaTypeEnum
        Unknown
        AudioFile
        VideoFile
        None = Unknown
        Audio = AudioFile
        AudioFormat = AudioFile
        Video = VideoFile
    End Enum

    Public Enum WAVENAMES
        WAVE_FORMAT_PCM = 1
    End Enum

#End Region
#Region "Functions"
    Public Declare Auto Function waveOutGetDevCaps Lib "winmm.dll" (
            ByVal uDeviceID As Integer,
            ByRef lpCaps As WAVEOUTCAPS,
            ByVal uSize As Integer) As Integer

    Public Declare Function waveOutGetNumDevs Lib "winmm.dll" (
            ) As Integer

    Public Declare Auto Function waveInGetDevCaps Lib "winmm.dll" (
            ByVal uDeviceID As Integer,
            ByRef lpCaps As WAVEINCAPS,
            ByVal uSize As Integer) As Integer

    Public Declare Function waveInGetNumDevs Lib "winmm.dll" (
            ) As Integer
#End Region
#Region "Functions (Wrapper)"

    ''' <summary>
    ''' Gives an empty string when the call returns a non-zero code, such as for an index outside
    ''' the device count.
    ''' </summary>
    Function GetWaveOutDeviceName(iDevice As Integer) As String

        Dim DevCaps As New WAVEOUTCAPS
        If waveOutGetDevCaps(iDevice, DevCaps, Marshal.SizeOf(DevCaps)) = 0 Then
            GetWaveOutDeviceName = DevCaps.szPname
        Else
            GetWaveOutDeviceName = ""
        End If

    End Function

    ''' <summary>
    ''' Returns -1 for a sample rate outside the five handled ones, and in that case leaves
    ''' returnLastDeviceIndex unchanged. Otherwise it counts the matching devices and sets
    ''' returnLastDeviceIndex to the highest matching index, or to -1 when none match.
    ''' </summary>
    Function GetNumberSuitableWaveOutDevices(minimumSampleRate As AudioFormat.SamplerateEnum, minimumChannels As AudioFormat.ChannelsEnum, ByRef returnLastDeviceIndex As Integer) As Integer

        Dim CheckFormat As Integer
        CheckFormat = 0
        Select Case minimumSampleRate
            Case AudioFormat.SamplerateEnum.Hz_96000
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_96M16
            Case AudioFormat.SamplerateEnum.FQ_48_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_48M16
            Case AudioFormat.SamplerateEnum.FQ_44_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_4M16
            Case AudioFormat.SamplerateEnum.FQ_22_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_2M16
            Case AudioFormat.SamplerateEnum.FQ_11_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_1M16
            Case Else
                Return -1
        End Select
        ' Only 16-bit flags are tested. With a channel value of 2, the mono bit doubles to the
        ' stereo bit, e.g. &H400 * 2 = &H800 for 44.1 kHz stereo.
        CheckFormat *= minimumChannels

        'Now search for suitable devices
        Dim lastSuitableDeviceIndex = -1
        Dim total = 0
        For i As Integer = 0 To waveOutGetNumDevs() - 1
            Dim DevCaps As New WAVEOUTCAPS
            ' A device whose capability query fails is skipped and not counted.
            If waveOutGetDevCaps(i, DevCaps, Marshal.SizeOf(DevCaps)) = 0 Then
                ' Any non-zero result of the And counts as a match, because the Integer converts
                ' to True.
                If (DevCaps.dwFormats And CheckFormat) Then
                    lastSuitableDeviceIndex = i
                    total += 1
                End If
            End If
        Next
        returnLastDeviceIndex = lastSuitableDeviceIndex
        Return total

    End Function

    ''' <summary>
    ''' Same as GetWaveOutDeviceName, but for capture devices.
    ''' </summary>
    Function GetWaveInDeviceName(iDevice As Integer) As String

        Dim DevCaps As New WAVEINCAPS
        If waveInGetDevCaps(iDevice, DevCaps, Marshal.SizeOf(DevCaps)) = 0 Then
            GetWaveInDeviceName = DevCaps.szPname
        Else
            GetWaveInDeviceName = ""
        End If

    End Function

    Function GetNumberSuitableWaveInDevices(minimumSampleRate As AudioFormat.SamplerateEnum, minimumChannels As AudioFormat.ChannelsEnum, ByRef returnLastDeviceIndex As Integer) As Integer

        Dim CheckFormat As Integer
        CheckFormat = 0
        ' Val turns the enum into a Double before the Case comparisons. The rest of the method
        ' mirrors the output device search.
        Select Case Val(minimumSampleRate)
            Case AudioFormat.SamplerateEnum.Hz_96000
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_96M16
            Case AudioFormat.SamplerateEnum.FQ_48_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_48M16
            Case AudioFormat.SamplerateEnum.FQ_44_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_4M16
            Case AudioFormat.SamplerateEnum.FQ_22_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_2M16
            Case AudioFormat.SamplerateEnum.FQ_11_KHZ
                CheckFormat = WaveFormatsEnum.WAVE_FORMAT_1M16
            Case Else
                Return -1
        End Select
        CheckFormat *= minimumChannels

        'Now search for suitable devices
        Dim lastSuitableDeviceIndex = -1
        Dim total = 0
        For i As Integer = 0 To waveInGetNumDevs() - 1
            Dim DevCaps As New WAVEINCAPS
            If waveInGetDevCaps(i, DevCaps, Marshal.SizeOf(DevCaps)) = 0 Then
                If (DevCaps.dwFormats And CheckFormat) Then
                    lastSuitableDeviceIndex = i
                    total += 1
                End If
            End If
        Next
        returnLastDeviceIndex = lastSuitableDeviceIndex
        Return total


    End Function


#End Region
#Region "Structures"

    ''' <summary>
    ''' The field order and widths follow the native wave format record used by winmm.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, Charset:=CharSet.Auto)>
    Public Structure WAVEFORMATEX
        Public wFormatTag As UInt16
        Public nChannels As UInt16
        Public nSamplesPerSec As UInt32
        Public nAvgBytesPerSec As UInt32
        Public nBlockAlign As UInt16
        Public wBitsPerSample As UInt16
        Public cbSize As UInt16

        ''' <summary>
        ''' Derives the dependent fields from nChannels, wBitsPerSample and nSamplesPerSec, so those
        ''' must be set first. For 16-bit stereo at 44100 Hz, nBlockAlign = 2 * 2 = 4 and
        ''' nAvgBytesPerSec = 4 * 44100 = 176400. A cbSize of 0 means no extra format bytes follow.
        ''' </summary>
        Public Sub SetAutoParams()
            nBlockAlign = nChannels * (wBitsPerSample \ 8)
            nAvgBytesPerSec = nBlockAlign * nSamplesPerSec
            cbSize = 0
        End Sub

    End Structure

#End Region

    Public Function GetMediaTypeFromFileExtension(filename As String) As MediaTypeEnum
        ' Accepts a path, a name, ".mp3" or "mp3". A text whose only dot is at index 0, or with no
        ' dot at all, is left as is, and the next line adds a missing dot.
        If filename.LastIndexOf(".") > 0 Then filename = IO.Path.GetExtension(filename)

        If Not Left(filename, 1) = "." Then filename = "." & filename
        ' Matching ignores case. Because .mp4 is caught by the video case here, it never reaches
        ' the fallback, even though DoesAudioFileNeedMfConversion also lists it.
        Select Case filename.ToLower
            Case ".wav", ".mp3", ".mp2", ".ogg", ".wma", ".opus"
                Return MediaTypeEnum.AudioFile
            Case ".avi", ".mpg", ".mp4"
                Return MediaTypeEnum.VideoFile
            Case Else
                ' Other extensions count as audio only when the MF check accepts them, e.g. ".m4a"
                ' or ".aac". Path.GetExtension there also accepts the bare extension built above.
                If DoesAudioFileNeedMfConversion(filename) Then
                    Return MediaTypeEnum.AudioFile
                Else
                    Return MediaTypeEnum.Unknown
                End If

        End Select

    End Function

    ''' <summary>
    ''' Decides from the extension alone, and for wav, mp3, mp2 and ogg also from the name, a
    ''' registry value and the file's header, whether the file goes through MF decoding. The .opus
    ''' extension and any unlisted extension give False.
    ''' </summary>
    Function DoesAudioFileNeedMfConversion(filename As String) As Boolean
        Select Case IO.Path.GetExtension(filename).ToLower
            Case ".3g2", ".3gp", ".3gp2", ".3gpp"
                Return True
            Case ".aac", ".adts"
                Return True
            Case ".m4a", ".m4v", ".mp4"
                Return True
            Case ".sami", ".smi"
                Return True
            Case ".wma", ".asf"
                Return True
            Case ".wav", ".mp3", ".mp2", ".ogg"
                'These files need MF decoding if they have unicode characters
                'NAudio does not support reading them for some reason
                'So, use MF decoding when name contains unicode characters.
                If Not StringWillConvertToASCII(filename) Then Return True
                ' Any non-zero value read for UseMP3PreConvert sends every MP3 with an ASCII name
                ' to MF conversion.
                If IO.Path.GetExtension(filename).ToLower.Equals(".mp3") Then
                    If BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE,
                               "SOFTWARE\GaldeLio\SmoothStream5", "UseMP3PreConvert", 1) Then Return True
                End If
                Try
                    ' A format read back as Nothing also selects MF, and MP3s whose rate enum is
                    ' below FQ_44_KHZ do too. An exception is swallowed and falls through to
                    ' False.
                    Dim fileFormat As AudioFormat = AudioFormat.ReadFromAudioFile(filename)
                    If fileFormat Is Nothing Then Return True
                    If fileFormat.FormatType = AudioFormat.FormatTypeEnum.Mp3 AndAlso fileFormat.SampleRate < AudioFormat.SamplerateEnum.FQ_44_KHZ Then
                        Return True
                    End If
                Catch ex As Exception

                End Try
                Return False
            Case ".opus"
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Gives an empty string for formats not listed here, which GetFormatFilter treats as adding no
    ''' entry.
    ''' </summary>
    Function GetAudioFormatName(formatType As AudioFormat.FormatTypeEnum, includeExtension As Boolean) As String

        Select Case formatType
            Case AudioFormat.FormatTypeEnum.Wav
                Return "Windows WAV" & If(includeExtension, " (WAV)", "")
            Case AudioFormat.FormatTypeEnum.Mp2
                Return "MPEG Layer 2" & If(includeExtension, " (mp2)", "")
            Case AudioFormat.FormatTypeEnum.Mp3
                Return "MPEG Layer 3" & If(includeExtension, " (mp3)", "")
            Case AudioFormat.FormatTypeEnum.Opus
                Return "Opus Audio" & If(includeExtension, " (opus)", "")
            Case AudioFormat.FormatTypeEnum.Ogg
                Return "Ogg Vorbis" & If(includeExtension, " (Ogg)", "")
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Produces a file-dialog pair of description and pattern, e.g. for Mp3 with the default
    ''' separator "MPEG Layer 3 (*.ext)|*.ext", where ext comes from
    ''' AudioFormat.GetAudioFileExtension. HiDefAF instead yields every named format chained
    ''' together this way.
    ''' </summary>
    Function GetFormatFilter(formatType As AudioFormat.FormatTypeEnum, Optional sepChar As String = "|") As String
        Select Case formatType
            Case AudioFormat.FormatTypeEnum.None
                Return ""
            Case AudioFormat.FormatTypeEnum.HiDefAF
                Dim Ret = ""
                ' HiDefAF is skipped to stop endless recursion, and None and unnamed formats
                ' add nothing. Every entry is followed by sepChar, so the result ends with one.
                For Each fmt As AudioFormat.FormatTypeEnum In [Enum].GetValues(GetType(AudioFormat.FormatTypeEnum))
                    If fmt = AudioFormat.FormatTypeEnum.HiDefAF Then Continue For
                    Dim s = GetFormatFilter(fmt, sepChar)
                    If Not s = "" Then
                        Ret &= s & sepChar
                    End If
                Next
                Return Ret
            Case Else
                Dim n = GetAudioFormatName(formatType, False)
                ' This is a string comparison, true for any non-empty name.
                If n > "" Then
                    Return n & " (*." & AudioFormat.GetAudioFileExtension(formatType) & ")" & sepChar & "*." & AudioFormat.GetAudioFileExtension(formatType)
                Else
                    Return ""
                End If

        End Select
    End Function

#Region "BytesPerSecond functions"

    ''' <summary>
    ''' Rounds the byte count down to a whole block, so a position never splits a sample frame. At
    ''' 176400 B/s with a block of 4, 0.1001 s gives 17657.64, and subtracting the remainder 1.64
    ''' gives 17656. The Double is converted to Integer on return.
    ''' </summary>
    Function ToBytes(format As NAudio.Wave.WaveFormat, time As TimeSpan) As Integer
        Dim exact As Double = ((time.TotalSeconds * format.AverageBytesPerSecond))
        Return exact - (exact Mod format.BlockAlign)
    End Function

    Function TimeFrom(format As NAudio.Wave.WaveFormat, bytes As Long) As TimeSpan
        ' Ticks are 100 ns, so seconds are multiplied by 10,000,000. For example, 88200 bytes at
        ' 176400 B/s gives 0.5 s, which is 5,000,000 ticks.
        Return TimeSpan.FromTicks((bytes / format.AverageBytesPerSecond * 10000000))
    End Function

    Function ToBlockAlign(ts As TimeSpan, format As NAudio.Wave.WaveFormat) As TimeSpan
        ' Snaps a time down to the start of its block. At 176400 B/s with a block of 4, 0.1001 s
        ' floors to 17657 bytes and trims to 17656, so about 0.10009 s is returned.
        Dim blocks As Double = Int(ts.TotalSeconds * format.AverageBytesPerSecond)
        Return TimeSpan.FromTicks(((blocks - (blocks Mod format.BlockAlign)) / format.AverageBytesPerSecond * 10000000))
    End Function

#End Region

#Region "Audio level functions"

    Public Function Percentage(ByVal curr As Double, ByVal total As Double) As Double
        ' The raw ratio times 100 is passed to ToRange with bounds 0 and 100. A zero total makes
        ' the division give Infinity or NaN before that call.
        Return ToRange((curr / total) * 100, 0R, 100)
    End Function

    Function ConvertPercentageToDecibels(percentage As Double) As Double
        ' Zero or negative input is replaced by a tiny value to avoid Log(0). That value, 1E-10
        ' percent, maps to -240 dB.
        If percentage <= 0 Then percentage = 0.0000000001
        ' Computes 20 * log10(p / 100), so 100 gives 0 dB and 50 gives about -6.02 dB.
        Return 20 * (Math.Log(percentage / 100) / Math.Log(10))
    End Function


    Function ConvertDecibelsToPercentage(db As Double) As Double
        ' The inverse of ConvertPercentageToDecibels: 0 dB gives 100, and -6.02 dB gives about 50.
        Return 100 * Math.Pow(10, db / 20)
    End Function

    Public Function ConvertToLog(ByVal value As Double) As Double
        ' Computes 50 * log10(value), so 10 gives 50 and 100 gives 100. Values below 1 come out
        ' negative and are set to 0 below, as is any negative input.
        If value > 0 Then
            value = Math.Log(value) / Math.Log(100) * 100
        End If

        If value < 0 Then
            value = 0
        End If

        Return value
    End Function
    'Scan the audio buffer to Get the maximum Left/Right levels.
    Public Function ScanBufferForMaxLevel(ByVal buffer As Single(), ByVal BufLen As Integer, ByVal NumberChannels As Short, ByRef MaxLeftLevel As Single, ByRef MaxRightLevel As Single, volStep As Short) As Single
        'Variables
        Dim LeftLevel, RightLevel As Double
        Dim i As UInteger

        'Sanity check
        If volStep <= 0 Then Return -1
        ' volStep must be a positive multiple of 4, and the two distinct negative codes tell these
        ' failures apart.
        If volStep Mod 4 <> 0 Then Return -2

        'Always starting at i = 0, scan the buffer For the highest sample for each channel with passed step increment
        For i = 0 To (BufLen - NumberChannels) / 2 - 1 Step volStep / 2
            ' The loop reads buffer(i) as left and buffer(i + 1) as right, stepping by volStep /
            ' 2, which is even, so the pairs stay aligned. With BufLen 1024, two channels and
            ' volStep 8, the bound is 510 and i runs 0, 4, 8 up to 508.
            LeftLevel = Math.Abs(buffer(i))
            ' The max levels are ByRef and only ever raised. The caller's starting values
            ' therefore act as a floor, and peaks build up across calls unless the caller resets
            ' them.
            If LeftLevel > MaxLeftLevel Then        'Store the Max level for the left channel
                MaxLeftLevel = LeftLevel
            End If
            If NumberChannels >= 2 Then                'Do the same for the right channel
                RightLevel = Math.Abs(buffer(i + 1))
                If RightLevel > MaxRightLevel Then
                    MaxRightLevel = RightLevel
                End If
            Else
                ' With one channel, the right peak copies the left, so both outputs report the
                ' same level.
                MaxRightLevel = MaxLeftLevel
            End If
        Next
        ' Returns the larger of the two running peaks, including any values carried in from the
        ' caller.
        Return Math.Max(MaxLeftLevel, MaxRightLevel)

    End Function

#End Region

End Module
