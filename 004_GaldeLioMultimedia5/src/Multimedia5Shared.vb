Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.ComponentModel
Public Module Multimedia5Shared

#Region "Media Devices"
    ''' <summary>
    ''' Defines the type of a media device
    ''' </summary>
    Public Enum MediaDeviceTypeEnum As Integer
        [Audio] = 0
        [Video] = 1
        ' The caller names of the audio output devices (SMX/WAS players).
        WAS = Audio
        OutputDevice = Audio
        SteroTool = Audio
        WaveOut = Audio
    End Enum
    ''' <summary>
    ''' Defines a media device
    ''' </summary>
    Public Structure MediaDevice
        ''' <summary>
        ''' The type of device
        ''' </summary>
        Public Property Type As MediaDeviceTypeEnum
        ''' <summary>
        ''' The device Id
        ''' </summary>
        ''' <remarks>generally used by the Media Subsystem</remarks>
        Public Property DeviceId As Integer
        ''' <summary>
        ''' The friendly caption for the device
        ''' </summary>
        ''' <remarks>Generally 'Device n: the device name' (except for the default device which is just the device name)</remarks>
        Public Property Caption As String
        ''' <summary>
        ''' Creates a new Media Device
        ''' </summary>
        ''' <param name="deviceType">The device type</param>
        ''' <param name="deviceId">The device Id</param>
        ''' <param name="caption">The device caption, Generally 'Device n: the device name' (except for the default device which is just the device name)</param>
        Public Sub New(deviceType As MediaDeviceTypeEnum, deviceId As Integer, caption As String)
            Me.Type = deviceType
            Me.DeviceId = deviceId
            Me.Caption = caption
        End Sub
    End Structure
    ''' <summary>
    ''' Enumerates all the Media Devices connected to this computer
    ''' </summary>
    ''' <param name="deviceType">The type of device to enumerate</param>
    ''' <returns>A List of MediaDevice structures</returns>
    Public Function GetAllMediaDevices(deviceType As MediaDeviceTypeEnum) As List(Of MediaDevice)
        Dim allDevices As New List(Of MediaDevice)
        ' Only Audio is handled; any other type returns an empty list.
        Select Case deviceType
            Case MediaDeviceTypeEnum.Audio
                ' A device id encodes device and output as 1000 + device × 100 + output; device 2,
                ' output 3 gives 1203. Ids stay distinct only while a device has fewer than 100
                ' outputs.
                For deviceNumber As Integer = 0 To PsStreamWas4.SS4WAS_GetPlaybackDeviceCount() - 1
                    Dim outputCount As Integer = PsStreamWas4.SS4WAS_GetDeviceNumOutputs(deviceNumber)
                    ' Each output of a multi-output device becomes its own entry.
                    If outputCount > 1 Then 'treat is as an expansion device
                        For outputNumber As Integer = 0 To outputCount - 1
                            allDevices.Add(New MediaDevice(MediaDeviceTypeEnum.Audio, (1000 + deviceNumber * 100) + outputNumber, PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.Audio, deviceNumber, outputNumber)))
                        Next
                    Else
                        ' A single-output device is listed once with output offset 0 in its id,
                        ' and its name is requested with output number 1.
                        allDevices.Add(New MediaDevice(MediaDeviceTypeEnum.Audio, 1000 + deviceNumber * 100, PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.Audio, deviceNumber, 1)))
                    End If
                Next
        End Select
        Return allDevices
    End Function
#End Region

#Region "Find Media System Formats"
    ''' <summary>
    ''' Get's all WaveOut Device Id's and names
    ''' </summary>
    ''' <param name="includeMapper">if True then includes the Wave Mapper</param>
    ''' <returns>list of MediaDevices</returns>
    Public Function GetAllWaveOutDevices(includeMapper As Boolean) As List(Of MediaDevice)
        Dim allWaveoutDevices As New List(Of MediaDevice)
        Dim startDevice As Integer
        If includeMapper Then
            ' -1 is the wave mapper id in the Windows multimedia API, so when it is included the
            ' mapper comes first.
            startDevice = -1
        Else
            startDevice = 0
        End If
        ' With no devices installed, the list holds only the mapper when includeMapper is True,
        ' and is empty otherwise.
        For deviceNumber As Integer = startDevice To MultimediaApi.waveOutGetNumDevs() - 1
            allWaveoutDevices.Add(New MediaDevice(MediaDeviceTypeEnum.Audio, deviceNumber, MultimediaApi.GetWaveOutDeviceName(deviceNumber)))
        Next
        Return allWaveoutDevices
    End Function
    ''' <summary>
    ''' Get's all WaveIn Device Id's and names
    ''' </summary>
    ''' <param name="includeMapper">if True then includes the Wave Mapper</param>
    ''' <returns>list of MediaDevices</returns>
    Public Function GetAllWaveInDevices(includeMapper As Boolean) As List(Of MediaDevice)
        Dim allWaveinDevices As New List(Of MediaDevice)
        Dim startDevice As Integer
        If includeMapper Then
            ' The same -1 mapper rule as for wave-out devices.
            startDevice = -1
        Else
            startDevice = 0
        End If
        For deviceNumber As Integer = startDevice To MultimediaApi.waveInGetNumDevs() - 1
            allWaveinDevices.Add(New MediaDevice(MediaDeviceTypeEnum.Audio, deviceNumber, MultimediaApi.GetWaveInDeviceName(deviceNumber)))
        Next
        Return allWaveinDevices
    End Function
#End Region
#Region "Check Audio Specs(samplerate etc)"
    ''' <summary>
    ''' Checks whether a given samplerate is valid
    ''' </summary>
    ''' <param name="nSampleRate">The Samplerate to check</param>
    ''' <returns>True if valid samplerate</returns>
    Public Function CheckSampleRate(ByVal nSampleRate As AudioFormat.SamplerateEnum) As Boolean
        Select Case nSampleRate
            Case AudioFormat.SamplerateEnum.FQ_8_KHZ, AudioFormat.SamplerateEnum.FQ_11_KHZ, AudioFormat.SamplerateEnum.FQ_22_KHZ, AudioFormat.SamplerateEnum.FQ_44_KHZ, AudioFormat.SamplerateEnum.FQ_48_KHZ
                Return True
            ' These rates are accepted as raw values, in addition to the named enum members.
            Case 32000, 33075, 96000
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Checks whether a given number of channels is valid
    ''' </summary>
    ''' <param name="nChannels">The number of Channels to check</param>
    ''' <returns>True if valid number of channels</returns>
    Public Function CheckNumberChannels(nChannels As AudioFormat.ChannelsEnum) As Boolean
        Select Case nChannels
            ' Only mono and stereo pass; Unset and any other count fail.
            Case AudioFormat.ChannelsEnum.MONO, AudioFormat.ChannelsEnum.STEREO
                Return True
            Case Else
                Return False
        End Select

    End Function
#End Region
#Region "Audio file length"
    ''' <summary>
    ''' returns the length of an audio file
    ''' </summary>
    ''' <param name="filename">The name of the audio file</param>
    ''' <returns>The length as a TimeSpan</returns>
    ''' <remarks>Renamed to ReadAudioFileLength to avoid recursion problem
    ''' Will potentially be removed in future versions</remarks>
    <Obsolete("Function renamed to ReadAudioFileLength", True)>
    Public Function GetAudioFileLength(ByVal filename As String) As TimeSpan

    End Function
    ''' <summary>
    ''' returns the length of an audio file using a new method that can handle all supported file types
    ''' </summary>
    ''' <param name="filename">The name of the audio file</param>
    ''' <returns>The length as a TimeSpan. If the length cannot be read -1 second is returned</returns>
    Public Function ReadAudioFileLength(ByVal filename As String) As TimeSpan
        ' A missing or empty file returns the -1 second sentinel without opening anything. Callers
        ' test for a negative duration.
        If GetFileLength(filename) <= 0 Then Return TimeSpan.FromSeconds(-1)
        Dim extension As String = System.IO.Path.GetExtension(filename).ToLower
        ' Only .mp2 goes through PSqAUDIOFILE2Lib, whose Duration is in milliseconds. If that path
        ' fails, -1 second is returned without trying BRAudio5.
        If extension = ".mp2" Then
            Try
                Dim psqFile As PSqAUDIOFILE2Lib.IAudioFile2 = New PSqAUDIOFILE2Lib.AudioFile2
                psqFile.OpenFile(filename, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
                Dim durationMs As Integer = psqFile.Duration
                psqFile.CloseFile()
                Return TimeSpan.FromMilliseconds(durationMs)
            Catch ex As Exception
                Return TimeSpan.FromSeconds(-1)
            End Try
        End If
        Try
            Dim duration As Single = 0.0F
            ' GetDuration gives seconds as a Single and returns 0 on success. Any other return
            ' code falls through to -1 second.
            If BRAudio5_API.GetDuration(filename, duration) = 0 Then Return TimeSpan.FromSeconds(duration)
        Catch ex As DllNotFoundException
            ' A missing library is always reported to the user; every other exception is silent.
            ReportError("using a function from the BRAudio5 library, it may not have been installed correctly", ex, False)
        Catch ex As Exception
            'fall out to return default
        End Try
        Return TimeSpan.FromSeconds(-1)
    End Function
    ''' <summary>
    ''' Counts the number of samples in an audio file.
    ''' </summary>
    ''' <param name="filename">The filename of the audio file</param>
    ''' <param name="silentMode">(optional) if True then any errors are not reported to the user</param>
    ''' <returns>0 if not a valid file or an error occurs, otherwise the nimber of samples in the file</returns>
    Public Function GetAudioFileSampleCount(ByVal filename As String, ByVal silentMode As Boolean) As ULong
        Dim psqFile As PSqAUDIOFILE2Lib.AudioFile2
        ' A missing or empty file gives 0, the same value as a failure.
        If GetFileLength(filename) <= 0 Then Return 0
        psqFile = Nothing
        Try
            psqFile = New PSqAUDIOFILE2Lib.AudioFile2
            psqFile.OpenFile(filename, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
            Return CULng(psqFile.nSamples)
        Catch ex As Exception
            ReportError("using a function from the PsqAudioFile2 library, it may not have been installed correctly", ex, silentMode)
            Return 0
        Finally
            ' Runs on success too, after the count has been taken. Close errors are swallowed so
            ' they cannot replace the result or the error already reported.
            Try
                If psqFile IsNot Nothing Then psqFile.CloseFile()
            Catch excp As Exception
                'do nothing
            End Try
        End Try
    End Function
#End Region

#Region "Broadcast Wave Format (http://www.blresearch.com/support/files/en/walliser.pdf)"
    ''' <summary>
    ''' Turns a fixed-size field into a string that ends at the first null. A Nothing array or any
    ''' exception gives an empty string.
    ''' </summary>
    Private Function GetStringFromNullTerminatedCharArray(sourceChars() As Char) As String
        Try
            Dim result As String = New String(sourceChars)
            Dim pos As Integer = result.IndexOf(vbNullChar, 0, StringComparison.Ordinal)
            If 0 <= pos Then Return result.Substring(0, pos)
            Return result
        Catch ex As Exception
            'return blank string
            Return ""
        End Try
    End Function
#Region "CART Chunk - for writing PFL information in Wav files. Specification: http://www.broadcasters.co.uk/WorkingGroups/CART_Adoption_Phase1_C03.aspx"
#Region "Structures"
    Public Enum CartChunkTimerEnum
        Unset = -1
        HookStart = 1
        HookEnd = 2
        LoopStart = 3
        LoopEnd = 4
    End Enum

    ''' <summary>
    ''' Indicates event markers and 'gap' information for a CART chunk TIMER data tag
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure CART_TIMER_TAG
        ''' <summary>
        ''' With ANSI marshalling the usage code takes 4 bytes and dwValue 4 more, so each tag is 8
        ''' bytes and the eight PostTimer tags take 64. The array is Nothing until Initialize runs.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Private _UsageChars() As Char
        ''' <summary>
        ''' An array of data tags indicating the 'hook' start point is sample number of 'gap' duration
        ''' </summary>
        Public dwValue As Integer
        ''' <summary>
        ''' Initialize must come first because the Usage setter reads the current array length.
        ''' </summary>
        Public Sub New(newUsage As String, newValue As Integer)
            Initialize()
            Me.Usage = newUsage
            Me.dwValue = newValue
        End Sub
        ''' <summary>
        ''' 4 digit alphanumeric code indicating the event marker
        ''' </summary>
        ''' <value>4 characters</value>
        ''' <returns>0 terminated string of characters</returns>
        ''' <remarks>see the CartChunkTimerEnum enumeration for available codes</remarks>
        Public Property Usage As String
            Get
                ' Every null character is removed, not only those after the first.
                Return New String(_UsageChars).Replace(vbNullChar, "")
            End Get
            Set(value As String)
                ' Count on an uninitialized array throws, so a tag created without the
                ' two-argument constructor needs Initialize before Usage is set.
                Dim nLength As Short = _UsageChars.Count
                ' Pads with spaces, not nulls. A short code such as "AB" reads back as "AB"
                ' followed by two spaces, because the getter removes only nulls.
                _UsageChars = Left(value, nLength).PadRight(nLength).ToCharArray
            End Set
        End Property

        Public Sub Initialize()
            ReDim _UsageChars(3)
        End Sub
    End Structure
    ''' <summary>
    ''' Information regarding the audio material and its usage for Aired Programing, Commercials, Announcements, Promos, News and Information, PSAs
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure CARTCHUNK
        ''' <summary>
        ''' Field order and SizeConst values are the byte layout written to the file. With the
        ''' default ANSI marshalling each Char is one byte, so the structure is 4 + 7×64 + 10 + 8 +
        ''' 10 + 8 + 3×64 + 4 + 8×8 + 276 + 1024 = 2048 bytes. Reordering or resizing a field shifts
        ''' every field after it.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Private _VersionChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _TitleChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _ArtistChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _CutIDChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _ClientIDChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _CategoryChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _ClassificationChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _OutCueChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> Private _StartDateChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Private _StartTimeChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> Private _EndDateChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Private _EndTimeChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _ProducerAppIDChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _ProducerAppVersionChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _UserDefChars() As Char
        Public dwLevelReference As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public PostTimer() As CART_TIMER_TAG
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=276)> Public Reserved As String
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1024)> Private _URLChars() As Char
        ''' <summary>
        ''' Version number of the Cart Chunk data version.
        ''' </summary>
        ''' <value>Must be a 4 character string</value>
        ''' <returns>0 terminated string of characters</returns>
        Public Property Version As String
            Get
                Return GetStringFromNullTerminatedCharArray(_VersionChars)
            End Get
            Set(value As String)
                ' Every CARTCHUNK setter takes its length from the current array, so Initialize
                ' must run before any property is set. Left cuts longer values, and padding with
                ' Chr(0) keeps each array at its SizeConst length.
                Dim nLength As Short = _VersionChars.Count
                _VersionChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the Title or Reporting.
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        ''' <remarks>The String should follow the following format: 
        ''' [Category]_[EventTitle]_[BraodcastDate]_[BroadcastTime]</remarks>
        Public Property Title As String
            Get
                Return GetStringFromNullTerminatedCharArray(_TitleChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _TitleChars.Count
                _TitleChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the Artist or Reporters name.
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        Public Property Artist As String
            Get
                Return GetStringFromNullTerminatedCharArray(_ArtistChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _ArtistChars.Count
                _ArtistChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the Cut ID – Audio file Unique Identifier.
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        ''' <remarks>The String should follow the following format:
        ''' [CutIDReporter]-[BroadcastDate]-[BroadcastTime] [:10][LanguageLocale]
        '''  The total length of the Cut ID should less 
        '''  than 64 spaces. When an audio file contains an archived story, the archival date and time should be added to the cu.
        '''  </remarks>
        Public Property CutID As String
            Get
                Return GetStringFromNullTerminatedCharArray(_CutIDChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _CutIDChars.Count
                _CutIDChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Defines an internal client ID
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        ''' <remarks>this contains two distinct information separated by ":"
        ''' &lt;name of the producing tool&gt; ":" &lt;version number&gt;
        ''' Version number: Version numbers of the modules delimited with a “:” between each module, e.g. 5.7.23.7 represents version of main application, mixer, cart tool.</remarks>
        Public Property ClientID As String
            Get
                Return GetStringFromNullTerminatedCharArray(_ClientIDChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _ClientIDChars.Count
                _ClientIDChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the local category to group the audio.
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        Public Property Category As String
            Get
                Return GetStringFromNullTerminatedCharArray(_CategoryChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _CategoryChars.Count
                _CategoryChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the classification of the audio
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        ''' <remarks>Dependent on the radio station. ex: Reporting, National News,Local affiliate News, Archives.</remarks>
        Public Property Classification As String
            Get
                Return GetStringFromNullTerminatedCharArray(_ClassificationChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _ClassificationChars.Count
                _ClassificationChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the ending to the Audio Clip. 
        ''' </summary>
        ''' <remarks>The value in the field should be listed as “A00“ EX: yada-yada-yada_A00 followed by the ID of the segments separated with a “_”. 
        ''' ex: APP ID-Message ID-Launch time_I00_A00 for the Intro section of the story</remarks>
        Public Property OutCue As String
            Get
                Return GetStringFromNullTerminatedCharArray(_OutCueChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _OutCueChars.Count
                _OutCueChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Defines the Start Date
        ''' </summary>
        ''' <value>the start date in the format YYYY-MM-DD</value>
        ''' <returns>the start date as a 0 terminated string</returns>
        Public Property StartDate As String
            Get
                Return GetStringFromNullTerminatedCharArray(_StartDateChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _StartDateChars.Count
                _StartDateChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Defines the start time
        ''' </summary>
        ''' <value>the start time in the format HH:MM:SS</value>
        ''' <returns>the time as a 0 terminated string</returns>
        Public Property StartTime As String
            Get
                Return GetStringFromNullTerminatedCharArray(_StartTimeChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _StartTimeChars.Count
                _StartTimeChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Defines the end date
        ''' </summary>
        ''' <value>the end date in the format YYYY-MM-DD</value>
        ''' <returns>the date as a 0 terminated string</returns>
        Public Property EndDate As String
            Get
                Return GetStringFromNullTerminatedCharArray(_EndDateChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _EndDateChars.Count
                _EndDateChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Defines the end time
        ''' </summary>
        ''' <value>the end time in the format HH:MM:SS</value>
        ''' <returns>the end time as a 0 terminated string</returns>
        Public Property EndTime As String
            Get
                Return GetStringFromNullTerminatedCharArray(_EndTimeChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _EndTimeChars.Count
                _EndTimeChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the program ID and indicates the software and serial number of the tagging application. 
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        ''' <remarks>This is defined as: &lt;Name of the producing tool&gt; ":" &lt;License number&gt; [":" &lt;salt key&gt;]
        ''' Producer Application ID: a number assigned to each producing tool. ex: &lt;3&gt;:&lt;license number&gt;:&lt;Salt Key&gt;</remarks>
        Public Property ProducerAppID As String
            Get
                Return GetStringFromNullTerminatedCharArray(_ProducerAppIDChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _ProducerAppIDChars.Count
                _ProducerAppIDChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' Contains the version number of the Application ID producing tool.
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        ''' <remarks>this contains Tool version number in the format X.Y.Z
        ''' Ex: 1.1.0</remarks>
        Public Property ProducerAppVersion As String
            Get
                ' Unlike the other getters, this one drops every null character instead of
                ' stopping at the first.
                Return New String(_ProducerAppVersionChars).Replace(vbNullChar, "")
            End Get
            Set(value As String)
                Dim nLength As Short = _ProducerAppVersionChars.Count
                _ProducerAppVersionChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property

        ''' <summary>
        ''' The ‘UserDef‘ field is intended to be used for internal (station or unit specific) codes or reference ID’s for the audio.
        ''' </summary>
        ''' <value>String up to 64 characters.</value>
        ''' <returns>0 terminated string of characters</returns>
        Public Property UserDef As String
            Get
                Return GetStringFromNullTerminatedCharArray(_UserDefChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _UserDefChars.Count
                _UserDefChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property
        ''' <summary>
        ''' 'Link' to the Scott file - allows a Cart wav file to be linked to its EDL file.
        ''' </summary>
        ''' <value>a string with a max length of 1024 characters</value>
        ''' <returns>0 terminated string of characters</returns>
        Public Property URL As String
            Get
                Return GetStringFromNullTerminatedCharArray(_URLChars)
            End Get
            Set(value As String)
                Dim nLength As Short = _URLChars.Count
                _URLChars = Microsoft.VisualBasic.Left(value, nLength).PadRight(nLength, Chr(0)).ToCharArray
            End Set
        End Property

        ''' <summary>
        ''' Each upper bound here is one less than the matching SizeConst above. Each PostTimer
        ''' element is initialized too; otherwise a tag's code array stays Nothing.
        ''' </summary>
        Public Sub Initialize()
            ReDim _VersionChars(3)
            ReDim _TitleChars(63)
            ReDim _ArtistChars(63)
            ReDim _CutIDChars(63)
            ReDim _ClientIDChars(63)
            ReDim _CategoryChars(63)
            ReDim _ClassificationChars(63)
            ReDim _OutCueChars(63)
            ReDim _StartDateChars(9)
            ReDim _StartTimeChars(7)
            ReDim _EndDateChars(9)
            ReDim _EndTimeChars(7)
            ReDim _ProducerAppIDChars(63)
            ReDim _ProducerAppVersionChars(63)
            ReDim _UserDefChars(63)
            ReDim _URLChars(1023)
            ReDim PostTimer(7)
            For index As Integer = 0 To PostTimer.Length - 1
                PostTimer(index).Initialize()
            Next
        End Sub
    End Structure
    ''' <summary>
    ''' A CART chunk with its chunk header
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure CARTCHUNK_TAG
        ''' <summary>
        ''' Two 32-bit header fields come before the payload, so this structure marshals to 8 + 2048
        ''' = 2056 bytes.
        ''' </summary>
        Public ckID As Integer
        ' Size of extended chunk
        Public ckSize As Integer
        Public ckData As CARTCHUNK

        ''' <summary>
        ''' Only the payload arrays are allocated; ckID and ckSize are left to the caller.
        ''' </summary>
        Public Sub Initialize()
            ckData.Initialize()
        End Sub
    End Structure
#End Region

#End Region
#Region "BEXT Chunk - for writing broadcast information in Wav files. Specification: http://www.broadcasters.co.uk/WorkingGroups/CART_Adoption_Phase1_B05.aspx"
#Region "structures"
    ''' <summary>
    ''' Contains information regarding the audio material for broadcast.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure BEXTCHUNK
        ''' <summary>
        ''' Field order and sizes form the fixed bext layout: 256 + 32 + 32 + 10 + 8 + 4 + 4 + 2 +
        ''' 64 + 190 = 602 bytes, with one byte per Char. TimeReference is one sample count split
        ''' into two halves, with the low half read as unsigned. For example, 13:00 at 48000 Hz is
        ''' 2,246,400,000 samples: that fits in the low half with the high half 0, but it shows as
        ''' negative in the signed Integer.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)> Private _DescriptionChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Private _OriginatorChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Private _OriginatorReferenceChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> Private _OriginationDateChars() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Private _OriginationTimeChars() As Char
        ''' <summary>
        ''' The low order 4 bytes (DWORD) of a 64 bit (8 byte) value. It contains the timecode of the first sample from Midnight this is expressed in number of samples (not hours, minutes, seconds, frames)
        ''' </summary>
        Public TimeReferenceLow As Integer
        ''' <summary>
        ''' The upper 4 bytes of the 64 bit value of TimeReference
        ''' </summary>
        Public TimeReferenceHigh As Integer
        ''' <summary>
        ''' indicates the Version number of the BWF format expressed in binary code (current version 1)
        ''' </summary>
        Public Version As Short
        ''' <summary>
        ''' Contais the SMPTE UMID
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64, ArraySubType:=UnmanagedType.U1)> Public SMPTEUMID() As Byte
        ''' <summary>
        ''' Reserved space. The description has been extended in the following way:
        ''' [Title]_[Reporter]-[Type]_[Date]_[Category]-[Language]
        '''[Title] = Event Title
        '''[Reporter] = Reporter Credentials
        '''[Type] = &lt;sound bites&gt; &lt;SPE&gt; &lt;RE&gt;
        '''[Date] = date interview
        '''[Category] = national news, general
        '''[Language] = en-US; en-GB
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=190)> Private Reserved As String
        Public Property Description As String
            Get
                Return GetStringFromNullTerminatedCharArray(_DescriptionChars)
            End Get
            Set(value As String)
                ' The BEXTCHUNK setters use fixed lengths rather than the array length, so they
                ' work before Initialize. Values are cut to the field size and padded with Chr(0).
                value = Microsoft.VisualBasic.Left(value, 256).PadRight(256, Chr(0))
                _DescriptionChars = value.ToCharArray
            End Set
        End Property
        Public Property Originator As String
            Get
                Return GetStringFromNullTerminatedCharArray(_OriginatorChars)
            End Get
            Set(value As String)
                value = Microsoft.VisualBasic.Left(value, 32).PadRight(32, Chr(0))
                _OriginatorChars = value.ToCharArray
            End Set
        End Property
        Public Property OriginatorReference As String
            Get
                Return GetStringFromNullTerminatedCharArray(_OriginatorReferenceChars)
            End Get
            Set(value As String)
                value = Microsoft.VisualBasic.Left(value, 32).PadRight(32, Chr(0))
                _OriginatorReferenceChars = value.ToCharArray
            End Set
        End Property
        Public Property OriginationDate As String
            Get
                Return GetStringFromNullTerminatedCharArray(_OriginationDateChars)
            End Get
            Set(value As String)
                value = Microsoft.VisualBasic.Left(value, 10).PadRight(10, Chr(0))
                _OriginationDateChars = value.ToCharArray
            End Set
        End Property
        Public Property OriginationTime As String
            Get
                Return GetStringFromNullTerminatedCharArray(_OriginationTimeChars)
            End Get
            Set(value As String)
                ' This field is padded with spaces instead of nulls. A short time reads back with
                ' trailing spaces, because the getter cuts only at a null.
                value = Microsoft.VisualBasic.Left(value, 8).PadRight(8)
                _OriginationTimeChars = value.ToCharArray
            End Set
        End Property


        Public Sub Initialize()
            ReDim _DescriptionChars(255)
            ReDim _OriginatorChars(31)
            ReDim _OriginatorReferenceChars(31)
            ReDim _OriginationDateChars(9)
            ReDim _OriginationTimeChars(8)
            ReDim SMPTEUMID(63)
        End Sub

    End Structure
#End Region
#End Region
#End Region


#Region "Create Audio file"
#Region "System API entry points"
    Private Const ACMFORMATDETAILS_FORMAT_CHARS As Integer = 128
    Private Const ACM_FORMATTAGDETAILSF_FORMATTAG As Integer = 1
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure ACMFORMATTAGDETAILS
        Public cbStruct As Integer
        Public dwFormatTagIndex As Integer
        Public dwFormatTag As Integer
        Public cbFormatSize As Integer
        Public fdwSupport As Integer
        Public cStandardFormats As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ACMFORMATDETAILS_FORMAT_CHARS)> <VBFixedString(128)> Public szFormatTAG As Byte()
        Public Sub Initialize()
            ReDim szFormatTAG(ACMFORMATDETAILS_FORMAT_CHARS - 1)
        End Sub
    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Structure ACMFORMATDETAILS
        ' struct size in bytes
        Public cbStruct As Integer
        Public dwFormatIndex As Integer
        Public dwFormatTag As Integer
        Public fdwSupport As Integer
        Public pWfx As Integer
        Public cbwfx As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ACMFORMATDETAILS_FORMAT_CHARS)> <VBFixedString(128)> Public szFormat As String
    End Structure
    ''' <summary>
    ''' Defines the parameters to SuggestFormat function
    ''' </summary>
    Private Enum FormatSuggestMasks As Integer
        ''' <summary>
        ''' retrieve the recommended format for a wave format tag
        ''' </summary>
        ACM_FORMATSUGGESTF_WFORMATTAG = &H10000
        ''' <summary>
        ''' Retrieve the recommended format for a given number of channels
        ''' </summary>
        ACM_FORMATSUGGESTF_NCHANNELS = &H20000
        ''' <summary>
        ''' ACM_FORMATSUGGESTF_NSAMPLESPERSEC Retrieve the recommended format for a given sampling rate
        ''' </summary>
        ACM_FORMATSUGGESTF_NSAMPLESPERSEC = &H40000
        ''' <summary>
        ''' Retrieve the recommended format for a given number of bits per sample
        ''' </summary>
        ACM_FORMATSUGGESTF_WBITSPERSAMPLE = &H80000
        ''' <summary>
        ''' Mask of the bits used for the type enumeration
        ''' </summary>
        ACM_FORMATSUGGESTF_TYPEMASK = &HFF0000
    End Enum
    Private Declare Function acmFormatSuggest Lib "msacm32" (ByVal had As Integer, ByRef pwfxSrc As MultimediaApi.WAVEFORMATEX, ByRef pwfxDst As MultimediaApi.WAVEFORMATEX, ByVal cbwfxDst As Integer, ByVal fdwSuggest As Integer) As Integer
    ''' <summary>
    ''' Alias of acmFormatSuggest that takes the destination as an address, for buffers larger than
    ''' WAVEFORMATEX.
    ''' </summary>
    Private Declare Function acmFormatSuggestDestVal Lib "msacm32" Alias "acmFormatSuggest" (ByVal had As Integer, ByRef pwfxSrc As MultimediaApi.WAVEFORMATEX, ByVal pwfxDst As Integer, ByVal cbwfxDst As Integer, ByVal fdwSuggest As Integer) As Integer
    ''' <summary>
    ''' ANSI entry point, matching the byte array used for szFormatTAG.
    ''' </summary>
    Private Declare Function acmFormatTagDetailsFN Lib "msacm32.dll" Alias "acmFormatTagDetailsA" (ByVal had As Integer, ByRef paftd As ACMFORMATTAGDETAILS, ByVal fdwDetails As Integer) As Integer
#End Region
    ''' <summary>
    ''' Create a an audiofile object with the specified format
    ''' </summary>
    ''' <param name="filename">The filename of the audio file to create</param>
    ''' <param name="audioFormat">the format of the new file</param>
    ''' <param name="SilentMode">if True then don't query overwrite files</param>
    ''' <returns>true if the operation was successful</returns>
    Public Function CreateAudioFile(ByVal filename As String, audioFormat As AudioFormat, ByVal SilentMode As Boolean) As Boolean
        EnterMethod()
        If audioFormat Is Nothing Then
            ' SilentMode suppresses only this message; the ReportError calls below always report.
            If Not SilentMode Then
                MsgBox("There was a problem creating the file '" & filename & "' becuase no Audio Format has been specified", MsgBoxStyle.Exclamation)
            End If
            ExitMethod("No audioformat")
            Return False
        End If
        Try
            ' Any existing file is deleted before the format is applied, so a later failure leaves
            ' no file at that path. A failed delete is always shown, whatever SilentMode says.
            If System.IO.File.Exists(filename) Then
                GeneralEx.DFSDelete(filename)
            End If
        Catch ex As Exception
            ReportError($"deleting the old file '{filename}'", ex, False)
            ExitMethod("Failed to delete old file")
            Return False
        End Try
        Dim newFile As New PSqAUDIOFILE2Lib.AudioFile2
        Dim fileFormat As PSqAUDIOFILE2Lib.FormatTypeConstants = PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT
        With audioFormat
            Select Case .FormatType
                Case AudioFormat.FormatTypeEnum.Wav
                    ' IMA ADPCM settings are not set directly. A temporary WAV is created through
                    ' ACM and its format is copied with SetFormatLikeSample. The temporary file is
                    ' then removed, and a failed delete is ignored.
                    If .WavFormatTag = AudioFormat.WavFormatTagsEnum.IMA_ADPCM Then
                        Dim newTempFilename As String = GetTempFilename("WAV")
                        ' If the template cannot be created, no file is created and the function
                        ' returns False.
                        If CreateWavFile(newTempFilename, .SampleRate, .Channels, .WavFormatTag) Then
                            fileFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.WAV
                            newFile.SetFormatLikeSample(newTempFilename)
                            Try
                                Kill(newTempFilename)
                            Catch ex As Exception
                                'ignore any errors
                            End Try
                        Else
                            ExitMethod("Failed to create the template file")
                            Return False
                        End If
                    Else
                        fileFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.WAV
                        ' Every other WAV tag is written as 16-bit PCM.
                        newFile.SetFormatPCM(.SampleRate, .Channels, PSqAUDIOFILE2Lib.BitsPerSampleConstants.BPS_16_BIT)
                    End If
                Case AudioFormat.FormatTypeEnum.Mp2
                    fileFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.MP2
                    newFile.SetFormatMP2(.SampleRate, .BitRate, .Channels)
                Case AudioFormat.FormatTypeEnum.Mp3
                    fileFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3
                    Dim lameFormat As New PSqAUDIOFILE2Lib.AudioFile2LameEnc
                    With lameFormat
                        .Frequency = audioFormat.SampleRate
                        .Bitrate = audioFormat.BitRate
                        .Channels = audioFormat.Channels
                    End With
                    newFile.SetFormatMP3Ex(lameFormat)
                Case AudioFormat.FormatTypeEnum.Ogg
                    fileFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.OGG
                    newFile.SetFormatOggVorbis(.SampleRate, .Channels, .BitRate, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, -1)
                ' The raw value 16 is rejected with its own trace message, ahead of the general
                ' invalid-format case.
                Case 16
                    ExitMethod("WMA not supported")
                    Return False
                Case Else
                    ExitMethod("invalid format")
                    Return False
            End Select
        End With
        ExitMethod("Creating file - format " & fileFormat.ToString)

        ' DEFAULT here means no format was set, so CreateFile is skipped.
        If fileFormat <> PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT Then

            Try
                ' Creating and then closing the file at once leaves an audio file with headers and
                ' no samples.
                newFile.CreateFile(filename, fileFormat)
            Catch ex As Exception
                ReportError("creating the new audio file " & filename, ex, False)
                ExitMethod("Failed to create file")
                Return False
            End Try
            Append("Close the audio file", DebugMode.Normal, DebugIndent.None)
            Try
                ' Close errors are ignored; the file already exists at this point.
                newFile.CloseFile()
            Catch exc As Exception

            End Try
        End If
        ExitMethod("Finished OK")
        Return True
    End Function
    ''' <summary>
    ''' Creates an empty WAV file
    ''' </summary>
    ''' <param name="filename">The name of the new file</param>
    ''' <param name="sampleRate">The samplerate of the new file</param>
    ''' <param name="channels">the number of channels in the file</param>
    ''' <returns>True if file created successfully</returns>
    Public Function CreateWavFile(ByVal filename As String, ByVal sampleRate As AudioFormat.SamplerateEnum, channels As AudioFormat.ChannelsEnum, formatTag As AudioFormat.WavFormatTagsEnum) As Boolean
        EnterMethod()

        ' An empty filename, unset rate or unset channel count is refused before any ACM call.
        If filename = "" Then
            ExitMethod("No filename")
            Return False
        End If
        If sampleRate = AudioFormat.SamplerateEnum.Unset Then
            ExitMethod("No Sample Rate")
            Return False
        End If
        If channels = AudioFormat.ChannelsEnum.Unset Then
            ExitMethod("No channels")
            Return False
        End If
        Dim sourceFormat As New MultimediaApi.WAVEFORMATEX
        With sourceFormat
            .wFormatTag = MultimediaApi.WAVENAMES.WAVE_FORMAT_PCM
            .nChannels = channels
            .nSamplesPerSec = sampleRate
            ' 16-bit PCM uses 2 bytes per sample per channel. 44100 Hz stereo gives 44100 × 2 × 2
            ' = 176400 bytes per second and a block align of 4.
            .nAvgBytesPerSec = CUInt(sampleRate * channels * 2.0)
            .nBlockAlign = CUShort(channels * 2.0)
            .wBitsPerSample = 16
            .cbSize = 0
            .SetAutoParams()
        End With
        ' Byte rate, block align and bits are left at 0 for acmFormatSuggest to fill. The flags
        ' below fix only tag, channels and rate.
        Dim requestedFormat As New MultimediaApi.WAVEFORMATEX
        With requestedFormat
            .wFormatTag = MultimediaApi.WAVENAMES.WAVE_FORMAT_PCM
            .nChannels = sourceFormat.nChannels
            .nSamplesPerSec = sourceFormat.nSamplesPerSec
            .nAvgBytesPerSec = 0
            .nBlockAlign = 0
            .wBitsPerSample = 0
            .cbSize = 0
            .SetAutoParams()
        End With
        Dim result As MultimediaApi.MMSYSERREnum = acmFormatSuggest(0, sourceFormat, requestedFormat, SizeOf(requestedFormat), FormatSuggestMasks.ACM_FORMATSUGGESTF_WFORMATTAG Or FormatSuggestMasks.ACM_FORMATSUGGESTF_NCHANNELS Or FormatSuggestMasks.ACM_FORMATSUGGESTF_NSAMPLESPERSEC)
        If result <> MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
            ExitMethod("acmForatSuggestFailed result=" & result.ToString)
            Return False
        End If
        Dim ftd As New ACMFORMATTAGDETAILS
        ftd.Initialize()
        With ftd
            .dwFormatTag = formatTag
            .cbFormatSize = 0
            .cStandardFormats = 0
            .dwFormatTagIndex = 0
            .fdwSupport = 0
            ' ACM reads cbStruct as the structure size. Initialize above sizes szFormatTAG to 128
            ' bytes, so SizeOf gives 6 × 4 + 128 = 152.
            .cbStruct = SizeOf(ftd)
        End With
        result = acmFormatTagDetailsFN(0, ftd, ACM_FORMATTAGDETAILSF_FORMATTAG)
        If result <> MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
            ExitMethod("acmFormatTagDetails failed - result=" & result.ToString)
            Return False
        End If
        ' cbFormatSize is the size of the largest format structure for this tag, and can include
        ' codec-specific bytes beyond WAVEFORMATEX.
        Dim neededSize As Integer = ftd.cbFormatSize
        Dim allocatedSize As Integer = neededSize
        ' The buffer must hold at least a full WAVEFORMATEX, because StructureToPtr writes the
        ' whole structure even when the codec format is smaller.
        If allocatedSize < SizeOf(sourceFormat) Then allocatedSize = SizeOf(sourceFormat)
        Dim bufPWFX As IntPtr = AllocHGlobal(allocatedSize)
        ' The destination keeps only the requested tag, channels and rate; the zeroed fields are
        ' filled by the driver's suggestion.
        sourceFormat.wFormatTag = ftd.dwFormatTag
        sourceFormat.nChannels = requestedFormat.nChannels
        sourceFormat.nSamplesPerSec = requestedFormat.nSamplesPerSec
        sourceFormat.nAvgBytesPerSec = 0
        sourceFormat.nBlockAlign = 0
        sourceFormat.wBitsPerSample = 0
        sourceFormat.cbSize = 0
        StructureToPtr(sourceFormat, bufPWFX, True)

        ' The destination is passed as a raw address so the driver can write bytes beyond
        ' WAVEFORMATEX. The size given is the codec's own size, not the possibly larger
        ' allocation.
        result = acmFormatSuggestDestVal(0, requestedFormat, CInt(bufPWFX), neededSize, FormatSuggestMasks.ACM_FORMATSUGGESTF_WFORMATTAG Or FormatSuggestMasks.ACM_FORMATSUGGESTF_NCHANNELS Or FormatSuggestMasks.ACM_FORMATSUGGESTF_NSAMPLESPERSEC)
        If result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
            Dim mmioInf As New MMIOINFO
            mmioInf.Initialize()
            Dim hmmio As Integer = mmioOpen(filename, mmioInf, MMIO_CREATE Or MMIO_READWRITE)
            If hmmio <> 0 Then
                ' Chunks are built in RIFF order: the WAVE form, then fmt holding the suggested
                ' format, then an empty data chunk.
                mmioSeek(hmmio, 0, SEEK_SET)

                Dim riffckInf As New MMCKINFO
                With riffckInf
                    .fccType = mmioStringToFOURCC("WAVE", 0)
                    .ckSize = 0
                    result = mmioCreateChunk(hmmio, riffckInf, MMIO_CREATERIFF)
                End With
                If result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                    Dim ckInf As New MMCKINFO
                    With ckInf
                        .ckID = mmioStringToFOURCC("fmt ", 0)
                        .ckSize = 0
                        result = mmioCreateChunk(hmmio, ckInf, 0)
                    End With
                    If result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                        ' Exactly neededSize bytes go into fmt, matching the size given to the
                        ' driver.
                        result = mmioWrite(hmmio, bufPWFX, neededSize)
                        result = mmioAscend(hmmio, ckInf, 0)
                        If result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                            Dim datackInf As New MMCKINFO
                            With datackInf
                                .ckID = mmioStringToFOURCC("data", 0)
                                .ckSize = 0

                                result = mmioCreateChunk(hmmio, datackInf, 0)
                            End With
                            If result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                                result = mmioGetInfo(hmmio, mmioInf, 0)
                                If result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                                    ' Ascending writes each chunk's size. The data chunk is
                                    ' ascended before the RIFF chunk so the RIFF size covers it.
                                    result = mmioAscend(hmmio, datackInf, 0)
                                    If result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                                        result = mmioAscend(hmmio, riffckInf, 0)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' The handle is closed whether or not every chunk step succeeded.
                mmioClose(hmmio, 0)
                hmmio = 0
            Else
                result = MultimediaApi.MMSYSERREnum.MMSYSERR_ERROR
            End If
        End If
        ' Every path after the allocation reaches this line, so the buffer is always freed.
        FreeHGlobal(bufPWFX)
        ExitMethod()
        Return result = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR
    End Function

#End Region

#Region "cart/BEXT - Write to Wav files"
#Region "MMIO Api"
    Friend Declare Function mmioOpenNoMMIOInf Lib "winmm.dll" Alias "mmioOpenA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szFileName As String, ByVal noMMIOInf As Integer, ByVal dwOpenFlags As Integer) As Integer
    Friend Declare Function mmioReadInteger16 Lib "winmm.dll" Alias "mmioRead" (ByVal hmmio As Integer, ByRef value As Int16, ByVal cch As Integer) As Int32
    Friend Declare Function mmioReadInteger32 Lib "winmm.dll" Alias "mmioRead" (ByVal hmmio As Integer, ByRef value As Int32, ByVal cch As Integer) As Int32
    Friend Declare Function mmioReadString Lib "winmm.dll" Alias "mmioRead" (ByVal hmmio As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef strString As String, ByVal cch As Integer) As Integer
    Friend Declare Function mmioReadHeader Lib "winmm.dll" Alias "mmioRead" (ByVal hmmio As Integer, ByRef wavefmtx As MultimediaApi.WAVEFORMATEX, ByVal cch As Integer) As Integer
    ''' <summary>
    ''' These overloads bind the same winmm export with different parameter types. A ByRef structure
    ''' is passed in its marshalled, packed ANSI layout, and that layout is what reaches the file.
    ''' </summary>
    Friend Declare Function mmioWrite Lib "winmm.dll" (ByVal hmmio As Integer, ByVal pch As Integer, ByVal cch As Integer) As Integer
    Friend Declare Function mmioWrite Lib "winmm.dll" (ByVal hmmio As Integer, ByVal pch As IntPtr, ByVal cch As Integer) As Integer
    Friend Declare Function mmioWrite Lib "winmm.dll" (ByVal hmmio As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef strString As String, ByVal cch As Integer) As Integer
    Friend Declare Function mmioWrite Lib "winmm.dll" (ByVal hmmio As Integer, ByRef cartChunk As CARTCHUNK, ByVal cch As Integer) As Integer
    Friend Declare Function mmioWrite Lib "winmm.dll" (ByVal hmmio As Integer, ByRef bextChunk As BEXTCHUNK, ByVal cch As Integer) As Integer
    Friend Declare Function mmioOpen Lib "winmm.dll" Alias "mmioOpenA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szFileName As String, ByRef lpmmioinfo As MMIOINFO, ByVal dwOpenFlags As Integer) As Integer
    Friend Declare Function mmioSeek Lib "winmm.dll" (ByVal hmmio As Integer, ByVal lOffset As Integer, ByVal iOrigin As Integer) As Integer
    Friend Declare Function mmioDescend Lib "winmm.dll" (ByVal hmmio As Integer, ByRef lpck As MMCKINFO, ByRef lpckParent As MMCKINFO, ByVal uFlags As Integer) As Integer
    Friend Declare Function mmioDescend Lib "winmm.dll" (ByVal hmmio As Integer, ByRef lpck As MMCKINFO, ByVal lpckParent As Integer, ByVal uFlags As Integer) As Integer
    Friend Declare Function mmioAscend Lib "winmm.dll" (ByVal hmmio As Integer, ByRef lpck As MMCKINFO, ByVal uFlags As Integer) As Integer
    Friend Declare Function mmioClose Lib "winmm.dll" (ByVal hmmio As Integer, ByVal uFlags As Integer) As Integer
    Friend Declare Function mmioCreateChunk Lib "winmm.dll" (ByVal hmmio As Integer, ByRef lpck As MMCKINFO, ByVal uFlags As Integer) As Integer
    Friend Declare Function mmioGetInfo Lib "winmm.dll" (ByVal hmmio As Integer, ByRef lpmmioinfo As MMIOINFO, ByVal uFlags As Integer) As Integer
    Friend Declare Function mmioRead Lib "winmm.dll" (ByVal hmmio As Integer, ByVal pch As Integer, ByVal cch As Integer) As Long
    Friend Declare Function mmioRead Lib "winmm.dll" (ByVal hmmio As Integer, ByRef byteArray() As Byte, ByVal cch As Integer) As Long
    Friend Declare Function mmioRead Lib "winmm.dll" (ByVal hmmio As Integer, ByRef cartChunk As CARTCHUNK, ByVal cch As Integer) As Long
    Friend Declare Function mmioRead Lib "winmm.dll" (ByVal hmmio As Integer, ByRef scotChunk As ScotRIFFChunk, ByVal cch As Integer) As Long
    Friend Declare Function mmioRead Lib "winmm.dll" (ByVal hmmio As Integer, ByRef bextChunk As BEXTCHUNK, ByVal cch As Integer) As Long
    ''' <summary>
    ''' A FOURCC packs four characters into an Integer. Chunk ids such as "cart" and "bext" go
    ''' through this call before a descend or create.
    ''' </summary>
    Friend Declare Function mmioStringToFOURCC Lib "winmm.dll" Alias "mmioStringToFOURCCA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef sz As String, ByVal uFlags As Integer) As Integer

    Friend Const SEEK_CUR As Int16 = 1
    Friend Const SEEK_END As Int16 = 2
    Friend Const SEEK_SET As Int16 = 0

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Friend Structure MMCKINFO
        Public ckID As Integer
        Public ckSize As Integer
        Public fccType As Integer
        Public dwDataOffset As Integer
        Public dwFlags As Integer
    End Structure
    Friend Const MMIO_CREATE As Integer = &H1000 '/* create new file (or truncate file) */
    ''' <summary>
    ''' MMIO_CREATERIFF and MMIO_FINDRIFF share &amp;H20; which meaning applies depends on whether
    ''' the call creates or descends.
    ''' </summary>
    Friend Const MMIO_CREATERIFF As Integer = &H20 ' /* create a new 'RIFF' chunk */
    Friend Const MMIO_READ As Integer = &H0 ' /* open file for reading only */
    Friend Const MMIO_WRITE As Integer = &H1
    Friend Const MMIO_READWRITE As Integer = &H2 ' /* open file for reading and writing */
    Friend Const MMIO_FINDLIST As Integer = &H40        '   /* used with mmioDescend */
    Friend Const MMIO_FINDPROC As Integer = &H40000     '/* look for a new procedure */
    Friend Const MMIO_FINDRIFF As Integer = &H20     '/* look for a new 'RIFF' chunk */
    Public Const MMIO_FINDCHUNK As Integer = &H10     '/* look for a chunk */
    ''' <summary>
    ''' Set in MMCKINFO.dwFlags so that mmioAscend rewrites the chunk size.
    ''' </summary>
    Friend Const MMIO_DIRTY As Integer = &H10000000 '  /* I/O buffer is dirty */

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Friend Structure MMIOINFO
        Public dwFlags As Integer
        Public fccIOProc As Integer
        Public pIOProc As Integer
        Public wErrorRet As Integer
        Public htask As Integer
        Public cchBuffer As Integer
        Public pchBuffer As Integer
        Public pchNext As Integer
        Public pchEndRead As Integer
        Public pchEndWrite As Integer
        Public lBufOffset As Integer
        Public lDiskOffset As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        <VBFixedArray(3)>
        Public adwInfo() As Integer
        Public dwReserved1 As Integer
        Public dwReserved2 As Integer
        Public hmmio As Integer
        ''' <summary>
        ''' Gives adwInfo the four elements SizeConst declares before the structure is passed to
        ''' winmm.
        ''' </summary>
        Public Sub Initialize()
            ReDim adwInfo(3)
        End Sub
    End Structure
#End Region
    ''' <summary>
    ''' Write cart Data to a given file.
    ''' </summary>
    ''' <param name="filename">the name of the file (must be a wav file)</param>
    ''' <param name="cartchunk">the information to write</param>
    ''' <param name="tagText">the acompanying text to write (Not used!) Must be empty quotes</param>
    ''' <param name="silentMode">If True then don't report errors</param>
    ''' <returns>True if the operation was successful</returns>
    Public Function WriteCartChunk(ByVal filename As String, ByVal cartchunk As CARTCHUNK, tagText As String, ByVal silentMode As Boolean) As Boolean
        ' Existence and the read-only attribute are checked first, so the common failures get a
        ' plain message instead of a multimedia error code.
        If Not System.IO.File.Exists(filename) Then
            ReportError($"writing CartChunk to the file '{filename}' because the file does not exist", "", silentMode)
            Return False
        End If
        If (System.IO.File.GetAttributes(filename) And System.IO.FileAttributes.[ReadOnly]) <> 0 Then
            ReportError($"writing CartChunk to the file '{filename}' because the file is marked as readonly", "", silentMode)
            Return False
        End If

        Dim hmmio As Integer
        hmmio = mmioOpenNoMMIOInf(filename, 0, MMIO_READWRITE)
        If hmmio = 0 Then
            ' A Declare call keeps the last Win32 error, which supplies the message text here.
            Dim errorInf As New Win32Exception(Err.LastDllError)
            ReportError($"opening the file '{filename}' to write CartChunk to:{vbLf}{vbLf}{errorInf.Message}.", "", silentMode)
            Return False
        End If
        Dim riffck As New MMCKINFO
        Dim ckInt As String = "WAVE"
        riffck.fccType = mmioStringToFOURCC(ckInt, 0)
        ' Descending with MMIO_FINDRIFF moves inside the WAVE form. A file without one is refused
        ' before anything is written.
        Dim nResult As MultimediaApi.MMSYSERREnum = CType(mmioDescend(hmmio, riffck, 0, MMIO_FINDRIFF), MultimediaApi.MMSYSERREnum)

        If nResult <> MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
            ' The error is read before mmioClose so that the close cannot change it.
            Dim errorInf As New Win32Exception(Err.LastDllError)
            mmioClose(hmmio, 0)
            ReportError($"searching the file '{filename}' for the WAVE header whilst attempting to write the CartChunk:{vbLf}{vbLf}{errorInf.Message}.", "Multimedia Subsystem error code " & nResult.ToString, silentMode)
            Return False
        End If
        Dim ckinf As New MMCKINFO
        ckInt = "cart"
        ckinf.ckID = mmioStringToFOURCC(ckInt, 0)
        Dim CartChunkExists As Boolean
        ' mmioDescend returns zero when it finds the chunk, so this branch runs only when no cart
        ' chunk exists. It then appends a new chunk at the end of the file, after the data chunk.
        If mmioDescend(hmmio, ckinf, riffck, MMIO_FINDCHUNK) Then
            mmioSeek(hmmio, 0, SEEK_END)
            ckInt = "cart"
            ckinf.ckID = mmioStringToFOURCC(ckInt, 0)
            ckinf.ckSize = 0
            ckinf.dwFlags = 0
            ckinf.dwDataOffset = 0
            ckinf.fccType = 0
            nResult = CType(mmioCreateChunk(hmmio, ckinf, 0), MultimediaApi.MMSYSERREnum)
            If nResult = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                CartChunkExists = False
            Else
                Dim errorInf As New Win32Exception(Err.LastDllError)
                ' Each failure path ascends and closes, so the handle is never left open on
                ' return.
                mmioAscend(hmmio, riffck, 0)
                mmioClose(hmmio, 0)
                ReportError($"attempting to create the CartChunk in the file '{filename}':{vbLf}{vbLf}{errorInf.Message}.", "Multimedia Subsystem error code " & nResult.ToString, silentMode)
                Return False
            End If
        Else
            CartChunkExists = True
        End If
        Dim bytesToWrite As Integer = Marshal.SizeOf(cartchunk)
        ' An existing chunk is never grown. If it is shorter than the structure, only its first
        ' ckSize bytes are written and the rest of the structure is dropped. A new chunk has
        ' ckSize 0 and receives the whole structure.
        If ckinf.ckSize > 0 Then bytesToWrite = Math.Min(ckinf.ckSize, Marshal.SizeOf(cartchunk))
        Dim bytesWritten As Integer = mmioWrite(hmmio, cartchunk, bytesToWrite)
        ' mmioWrite returns -1 on error and the byte count otherwise.
        If bytesWritten = -1 Then
            mmioAscend(hmmio, ckinf, 0)
            mmioAscend(hmmio, riffck, 0)
            mmioClose(hmmio, 0)
            ReportError($"writing CartChunk to the file '{filename}' because nothing was written to the file", "", silentMode)
            Return False
        End If
        If CartChunkExists Then
            ' An existing chunk keeps its size, and whatever follows the structure is overwritten
            ' with space-padded tagText. A 4096-byte chunk gets 2048 bytes of structure and 2048
            ' bytes of padding. A chunk of 2048 bytes or less gets no padding.
            bytesToWrite = ckinf.ckSize - bytesWritten
        Else
            ' A new chunk gets tag text after the 2048-byte structure: at least 30720 bytes, or
            ' five bytes per tag character if that is more. With an empty tagText the new chunk is
            ' 2048 + 30720 = 32768 bytes. tagText must not be Nothing on this path, because its
            ' Length is read directly.
            bytesToWrite = Math.Max(30720, tagText.Length * 5)
        End If

        If bytesToWrite > 0 Then
            ' Left and PadRight make tagText exactly bytesToWrite characters, written as one ANSI
            ' byte each.
            tagText = Left(tagText, bytesToWrite).PadRight(bytesToWrite)
            If tagText > "" Then
                If mmioWrite(hmmio, tagText, tagText.Count) = -1 Then
                    mmioAscend(hmmio, ckinf, 0)
                    mmioAscend(hmmio, riffck, 0)
                    mmioClose(hmmio, 0)
                    Return False
                End If
            End If
        End If
        ' MMIO_DIRTY makes mmioAscend rewrite the chunk size field, even for a chunk that was
        ' found rather than created here.
        ckinf.dwFlags = ckinf.dwFlags Or MMIO_DIRTY
        mmioAscend(hmmio, ckinf, 0)
        ' mmioAscend on a dirty chunk takes the current file position as the end of its data.
        ' Seeking to the end first makes the RIFF size cover every chunk, including one just
        ' appended.
        mmioSeek(hmmio, 0, SEEK_END)
        riffck.dwFlags = riffck.dwFlags Or MMIO_DIRTY
        mmioAscend(hmmio, riffck, 0)
        mmioClose(hmmio, 0)
        hmmio = 0
        Return True
    End Function
    ''' <summary>
    ''' Writes a BEXT Chunk to an audiofile.
    ''' </summary>
    ''' <param name="filename">the name of the audio file (Must be a .wav file)</param>
    ''' <param name="bextChunk">the bext chunk to write to the file</param>
    ''' <param name="silentMode">if true then don't report errors</param>
    ''' <returns>true if all went Ok</returns>
    ''' <remarks>will not write if the file is readonly or the chunk is larger than the data already in the file</remarks>
    Public Function WriteBEXTChunk(ByVal filename As String, bextChunk As BEXTCHUNK, ByVal silentMode As Boolean) As Boolean

        If Not System.IO.File.Exists(filename) Then
            ReportError($"writing Broadcast Wave information to the file '{filename}' because the file does not exist", "", silentMode)
            Return False
        End If
        If (System.IO.File.GetAttributes(filename) And System.IO.FileAttributes.[ReadOnly]) <> 0 Then
            ReportError($"writing Broadcast Wave information to the file '{filename}' because the file is marked as readonly", "", silentMode)
            Return False
        End If

        Dim noMMIOInf As Integer
        noMMIOInf = mmioOpenNoMMIOInf(filename, 0, MMIO_READWRITE)
        If noMMIOInf = 0 Then
            ' Unlike WriteCartChunk, no Win32 message is added here; only the file name is
            ' reported.
            ReportError($"opening the file '{filename}' to write Broadcast Wave information to.", "", silentMode)
            Return False
        End If
        Dim riffck As New MMCKINFO
        Dim ckInt As String = "WAVE"
        riffck.fccType = mmioStringToFOURCC(ckInt, 0)
        Dim nResult As MultimediaApi.MMSYSERREnum = CType(mmioDescend(noMMIOInf, riffck, 0, MMIO_FINDRIFF), MultimediaApi.MMSYSERREnum)

        If nResult <> MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
            mmioClose(noMMIOInf, 0)
            ReportError($"searching the file '{filename}' for the WAVE header whilst attempting to write the Broadcast Wave information.", "Multimedia Subsystem error code " & nResult.ToString, silentMode)
            Return False
        End If
        Dim ckinf As New MMCKINFO
        ckInt = "bext"
        ckinf.ckID = mmioStringToFOURCC(ckInt, 0)
        Dim bextChunkExists As Boolean
        ' The same inverted test as in WriteCartChunk: a nonzero result means no bext chunk was
        ' found, so a new one is appended at the end of the file.
        If mmioDescend(noMMIOInf, ckinf, riffck, MMIO_FINDCHUNK) Then
            mmioSeek(noMMIOInf, 0, SEEK_END)
            ckInt = "bext"
            ckinf.ckID = mmioStringToFOURCC(ckInt, 0)
            ckinf.ckSize = 0
            ckinf.dwFlags = 0
            ckinf.dwDataOffset = 0
            ckinf.fccType = 0
            nResult = CType(mmioCreateChunk(noMMIOInf, ckinf, 0), MultimediaApi.MMSYSERREnum)
            If nResult = MultimediaApi.MMSYSERREnum.MMSYSERR_NOERROR Then
                bextChunkExists = False
            Else
                mmioAscend(noMMIOInf, riffck, 0)
                mmioClose(noMMIOInf, 0)
                ReportError($"attempting to create the Broadcast Wave information in the file '{filename}'", "Multimedia Subsystem error code " & nResult.ToString, silentMode)
                Return False
            End If
        Else
            bextChunkExists = True
        End If
        Dim bytesToWrite As Integer = Marshal.SizeOf(bextChunk)
        ' The same size rule as for the cart chunk: the 602-byte structure is cut to the size of
        ' an existing chunk, and a new chunk receives all 602 bytes.
        If ckinf.ckSize > 0 Then bytesToWrite = Math.Min(ckinf.ckSize, Marshal.SizeOf(bextChunk))

        Dim bytesWritten As Integer = mmioWrite(noMMIOInf, bextChunk, bytesToWrite)
        If bytesWritten = -1 Then
            mmioAscend(noMMIOInf, ckinf, 0)
            mmioAscend(noMMIOInf, riffck, 0)
            mmioClose(noMMIOInf, 0)
            ReportError($"writing Broadcast Wave information to the file '{filename}' because nothing was written to the file", "", silentMode)
            Return False
        End If
        If bextChunkExists Then
            If bytesWritten < ckinf.ckSize Then
                ' When an existing chunk is larger than the structure, its remaining bytes are
                ' skipped, not cleared. Older data past byte 602 of the chunk stays in the file.
                mmioSeek(noMMIOInf, ckinf.ckSize - bytesWritten, SEEK_CUR)
            End If
        End If

        ckinf.dwFlags = ckinf.dwFlags Or MMIO_DIRTY
        mmioAscend(noMMIOInf, ckinf, 0)
        ' Seek to the end before ascending, as in WriteCartChunk, so the rewritten RIFF size
        ' includes the whole file.
        mmioSeek(noMMIOInf, 0, SEEK_END)
        riffck.dwFlags = riffck.dwFlags Or MMIO_DIRTY
        mmioAscend(noMMIOInf, riffck, 0)
        mmioClose(noMMIOInf, 0)
        noMMIOInf = 0
        Return True
    End Function
#End Region

End Module
