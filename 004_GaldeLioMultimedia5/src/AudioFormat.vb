' Describes one audio encoding (file type, sample rate, channels, bitrate, bits per sample and WAV
' tag) as a bindable object. Each setter that changes a value raises PropertyChanged, including
' for the derived Description, and most also mark the object Edited. Copies travel through the
' LegacySerialisation string: CopyFrom, GetCopy and the format chooser write one instance's string
' and parse it into another, so a copy keeps only the fields that string carries. Shared helpers
' map between file extensions and FormatTypeEnum, and ReadFromAudioFile builds an instance from a
' file's detected properties. Equals and CompareTo check the same fields, so equality and sort
' order agree.
Imports System.ComponentModel
Imports System.Windows
Imports EnumFunctions

Public Class AudioFormat
	Implements IComparable(Of AudioFormat), INotifyPropertyChanged

	'---------------------------------------------------------------------------------
	'- Class Constants
	'---------------------------------------------------------------------------------

	'Events for this class
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for the given name. Setters also call it for Description and
    ''' HasBitRate, because those read-only values are derived from the fields and bindings learn of
    ''' their change only this way.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal [propName] As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs([propName]))
	End Sub


	''' <summary>
	''' Returns the extension without a leading dot, e.g. Mp3 gives "mp3". None, MfCompatible and
	''' the combined or remaining values give an empty string.
	''' </summary>
	Public Shared Function GetAudioFileExtension(ByVal formatType As FormatTypeEnum) As String
		Select Case formatType
			Case FormatTypeEnum.Wav : Return "wav"
			Case FormatTypeEnum.Ogg : Return "ogg"
			Case FormatTypeEnum.Mp2 : Return "mp2"
			Case FormatTypeEnum.Mp3 : Return "mp3"
			Case FormatTypeEnum.Opus : Return "opus"
			Case Else : Return ""
		End Select
	End Function

	Public Shared Function GetAudioFormatTypeFromFileExtension(ByVal filename As String) As FormatTypeEnum
		'File name format MUST be name.xxx where "xxx" is the extension
		If (filename.LastIndexOf(".") > 0) Then
			'If the Argument filename is a full path and filename,
			'  then extract just the filename part (with extension)
			filename = IO.Path.GetExtension(filename)
		End If
		' A bare extension without a dot, such as "mp3", becomes ".mp3". A name that starts with a
		' dot and has no other dot is kept as it is because LastIndexOf returns 0. A full path
		' such as "C:\a\b.MP3" is reduced to ".MP3" above and matched in lower case. Nothing as
		' filename throws on LastIndexOf.
		If Left$(filename, 1) <> "." Then
			filename = "." & filename
		End If
		Select Case filename.ToLower          'convert to lower case before selecting
			Case ".wav" : Return FormatTypeEnum.Wav
			Case ".ogg" : Return FormatTypeEnum.Ogg
			Case ".mp2" : Return FormatTypeEnum.Mp2
			Case ".mp3" : Return FormatTypeEnum.Mp3
			Case ".opus" : Return FormatTypeEnum.Opus
			Case Else
				' An extension outside the five native ones is passed to MultimediaApi still
				' dotted and in its original case. If that call reports the file needs MF
				' conversion the type is MfCompatible, otherwise None.
				If MultimediaApi.DoesAudioFileNeedMfConversion(filename) = True Then
					Return FormatTypeEnum.MfCompatible
				End If
				Return FormatTypeEnum.None
		End Select
	End Function

#Region "Class Enumerations"
	''' <summary>
	''' Values are distinct bits, with None being 1 rather than 0, so sets of formats combine with
	''' Or and are tested with And, as ShowFormatChooser does; e.g. All is 2 Or 4 = 6 and
	''' AllWithOpus is 2 Or 4 Or 64 = 70.
	''' </summary>
	Public Enum FormatTypeEnum
		<Description("None")>
		<EnumOrder(Order:=0)>
		None = 1
		<Description("Linear PCM Wave (.wav)")>
		<EnumOrder(Order:=1)>
		Wav = 2
		<Description("MPEG Layer 3 (.mp3)")>
		<EnumOrder(Order:=2)>
		Mp3 = 4
		<Description("Ogg Vorbis (.ogg)")>
		<EnumOrder(Order:=4)>
		Ogg = 8
		<Description("MPEG Layer 2 (.mp2)")>
		<EnumOrder(Order:=5)>
		Mp2 = 32
		<Description("Opus Audio")>
		<EnumOrder(Order:=5)>
		Opus = 64
		<Description("Other supported Formats")>
		<EnumOrder(Order:=98)>
		MfCompatible = 32768

		<Description("Main Formats")>
		<EnumOrder(Order:=99)>
		All = Wav Or Mp3
		AllWithOpus = Wav Or Mp3 Or Opus
		<Description("Windows Media Audio (.wma)")>
		Wma = 16
		<Description("Ogg FLAC")>
		OggFlac = 128
		' MIDI (DigiTrax) files, which have no audio format to read.
		MidiDigiTrax = 65536
		' Every format the file dialogs know (see MultimediaApi.GetFormatFilter).
		HiDefAF = 16384
		' The names the playout's code (007) gives these values, and the values only it uses.
		AudioVideo = 1024
	End Enum
	Public Enum ChannelsEnum
		Unset = 0
		Mono = 1
		Stereo = 2
	End Enum
	''' <summary>
	''' Each member's value is the rate in hertz, so CInt of a member gives the number that ToString
	''' formats and LegacySerialisation writes.
	''' </summary>
	Public Enum SamplerateEnum
		<Description("8,000Hz")> FQ_8_KHZ = 8000
		<Description("11,025Hz")> FQ_11_KHZ = 11025
		<Description("22,050Hz")> FQ_22_KHZ = 22050
		<Description("44,100Hz")> FQ_44_KHZ = 44100
		<Description("48,000Hz")> FQ_48_KHZ = 48000
		<Description("96,000Hz")> Hz_96000 = 96000
		Unset = 0
	End Enum
	''' <summary>
	''' The alias has the same value as IMA_ADPCM, so both names compare equal and ToString shows
	''' either as "IMA ADPCM".
	''' </summary>
	Public Enum WavFormatTagsEnum As Integer
		<Description("Linear WAV (PCM)")> PCM = 1
		<Description("IMA ADPCM Compressed")> IMA_ADPCM = 17 '(0x11)
		WAVFORMAT_DVI_IMA_ADPCM = IMA_ADPCM
	End Enum
	''' <summary>
	''' Values are kilobits per second, the unit BitRate holds; BytesPerSecond multiplies by 1000
	''' and ReadFromAudioFile divides by 1000 to convert.
	''' </summary>
	Public Enum BitRateEnum
		BrNone = 0
		<Description("8 Kilobits p/s")> Br8Kbps = 8
		<Description("16 Kilobits p/s")> Br16Kbps = 16
		<Description("24 Kilobits p/s")> Br24Kbps = 24
		<Description("32 Kilobits p/s")> Br32Kbps = 32
		<Description("40 Kilobits p/s")> Br40Kbps = 40
		<Description("48 Kilobits p/s")> Br48Kbps = 48
		<Description("56 Kilobits p/s")> Br56Kbps = 56
		<Description("64 Kilobits p/s")> Br64Kbps = 64
		<Description("80 Kilobits p/s")> Br80Kbps = 80
		<Description("96 Kilobits p/s")> Br96Kbps = 96
		<Description("112 Kilobits p/s")> Br112Kbps = 112
		<Description("128 Kilobits p/s")> Br128Kbps = 128
		<Description("160 Kilobits p/s")> Br160Kbps = 160
		<Description("192 Kilobits p/s")> Br192Kbps = 192
		<Description("224 Kilobits p/s")> Br224Kbps = 224
		<Description("256 Kilobits p/s")> Br256Kbps = 256
		<Description("320 Kilobits p/s")> Br320Kbps = 320
	End Enum

    ''' <summary>
    ''' FF_ALL is &amp;H7FFF, the low 15 bits, so it also includes CommonFormats, CustomFormats and
    ''' Other as well as every FF_ section bit.
    ''' </summary>
    <Flags>
    Public Enum FormatChooserSectionEnum
        FF_SAMPLERATESELECTION = &H1
        FF_CHANNELSELECTION = &H4
        FF_WAVFORMATSELECTION = &H8
        FF_PROFILESELECTION = &H10
        FF_BITRATESELECTION = &H20

        FF_ALL = &H7FFF
        ' The names the playout's code (007) gives these values, and the values only it uses.
        CommonFormats = &H100
        CustomFormats = &H200
        Other = &H400
        All = FF_ALL
    End Enum

#End Region

	'---------------------------------------------------------------------------------
	'- Class Variables
	'---------------------------------------------------------------------------------

	Public Event EditedEvent(ByVal bEdited As Boolean)
	''' <summary>
	''' Set True by the FormatType, SampleRate, Channels, BitRate, BitsPerSample and WavFormatTag
	''' setters when they change a value; the default constructor starts it False.
	''' </summary>
	Private _Edited As Boolean
	Private _InhibitEvents As Boolean

	Private _FormatType As FormatTypeEnum       'The FORMAT of the audio file
	Private _SampleRate As SamplerateEnum
	Private _Channels As ChannelsEnum

	'Bitrate of a coded file
	Private _BitRate As Integer

	Private _BitsPerSample As Integer
	Private _WavFormatTag As WavFormatTagsEnum = WavFormatTagsEnum.PCM    'Describes the Wav code used in each Wav file

	'Any other usage to be associated with this AudioFormat
	Private _UserData As Object = Nothing

#Region "Edited Property"
	'Class Properties
	Public Property Edited As Boolean
		Set(ByVal value As Boolean)
			' Raised even when the value is unchanged, so setting Edited to True twice fires
			' PropertyChanged twice and, unless inhibited, EditedEvent twice.
			_Edited = value
			NotifyPropertyChanged("Edited")
			' InhibitEvents suppresses only EditedEvent; PropertyChanged above is raised either
			' way.
			If Not _InhibitEvents Then
				RaiseEvent EditedEvent(_Edited)
			End If
		End Set
		Get
			Return _Edited
		End Get
	End Property
#End Region

	Public Property InhibitEvents As Boolean
		Set(ByVal value As Boolean)
			_InhibitEvents = value
		End Set
		Get
			Return _InhibitEvents
		End Get
	End Property

#Region "FormatType Property"
	Public Property FormatType As FormatTypeEnum
		Set(ByVal value As FormatTypeEnum)
			' Assigning the current type raises no events and leaves Edited as it is.
			If value <> _FormatType Then
				_FormatType = value
				' _FormatType is already Opus here, so the SampleRate setter forces 48,000 Hz; if
				' the rate is already 48,000 Hz that setter does nothing. Moving away from Opus
				' does not restore the earlier rate.
				If value = FormatTypeEnum.Opus Then
					SampleRate = SamplerateEnum.FQ_48_KHZ
				End If
				NotifyPropertyChanged("FormatType")
				NotifyPropertyChanged("HasBitRate")
				NotifyPropertyChanged("Description")
				Edited = True
			End If
		End Set
		Get
			' Assigning to the property name inside its getter sets the return value in Visual
			' Basic; it does not call the setter.
			FormatType = _FormatType
		End Get
	End Property
#End Region

#Region "SampleRate Property"
    Public Property SampleRate As SamplerateEnum
        Set(ByVal value As SamplerateEnum)
            ' The test uses the requested value, so for Opus a request of 44,100 Hz while the
            ' field holds 48,000 passes it, is replaced by 48,000, and still sets Edited and
            ' raises the change events.
            If value <> _SampleRate Then
				If _FormatType = AudioFormat.FormatTypeEnum.Opus Then
					value = SamplerateEnum.FQ_48_KHZ
				End If
                _SampleRate = value
                Edited = True
                NotifyPropertyChanged("SampleRate")
                NotifyPropertyChanged("Description")
			End If
		End Set
		Get
			SampleRate = _SampleRate
		End Get
	End Property
#End Region

#Region "BytesPerSec READ ONLY Property"
	'Returns the bytes per seconds
	Public ReadOnly Property BytesPerSecond() As Integer
		Get
			Dim wf As MultimediaApi.WAVEFORMATEX 'Note This is a structure (not class!)
			Select Case _FormatType
				Case AudioFormat.FormatTypeEnum.Wav '--- WAV file - Use a WaveFormateX to simplify calculation
					wf.wFormatTag = _WavFormatTag
					wf.nChannels = _Channels
					' The fields describe 16-bit samples whatever BitsPerSample holds. Before
					' SetAutoParams, nAvgBytesPerSec is rate × channels × 2, e.g. 44,100 × 2 × 2 =
					' 176,400 for stereo; the value returned is what it holds after that call.
					wf.nSamplesPerSec = _SampleRate * 1
					wf.nAvgBytesPerSec = wf.nSamplesPerSec * wf.nChannels * 2
					wf.nBlockAlign = wf.nChannels * 2
					wf.wBitsPerSample = 16
					wf.cbSize = 0
					wf.SetAutoParams()
					Return wf.nAvgBytesPerSec
				Case Else '--- Not a Wav file - Calculate from BitRate
					' Multiplies by 1000, so 128 gives 128 * 1000 \ 8 = 16,000 bytes per second. A
					' BitRate of 0 gives 0.
					Return (_BitRate * 1000) \ 8
			End Select
		End Get
	End Property
#End Region

#Region "Channels Property"
	Public Property Channels As ChannelsEnum
		Set(ByVal value As ChannelsEnum)
			If value <> _Channels Then
				_Channels = value
				Edited = True
				NotifyPropertyChanged("Channels")
				NotifyPropertyChanged("Description")
			End If
		End Set
		Get
			Channels = _Channels
		End Get
	End Property
#End Region

#Region "BitRate Property"
	Public Property BitRate As Integer
		Set(ByVal value As Integer)
			If value <> _BitRate Then
				_BitRate = value
				Edited = True
                NotifyPropertyChanged("BitRate")
                NotifyPropertyChanged("Description")
			End If
		End Set
		Get
			BitRate = Me._BitRate
		End Get
	End Property
#End Region

#Region "HasBitRate READ ONLY Property"
	'For Queries only. Wav files dont have a bitrate, Encoded files do
	Public ReadOnly Property HasBitRate As Boolean
		Get
			' Every type other than Wav, including None and MfCompatible, counts as having a
			' bitrate, and this decides whether LegacySerialisation writes BitRate.
			Select Case _FormatType
				Case AudioFormat.FormatTypeEnum.Wav
					Return False
				Case Else                                             'Coded files have a bitrate
					Return True
			End Select
		End Get
	End Property
#End Region

#Region "BitsPerSample Property"
	Public Property BitsPerSample As Integer
		Set(ByVal value As Integer)
			If value <> _BitsPerSample Then
				_BitsPerSample = value
				Edited = True
				NotifyPropertyChanged("BitsPerSample")
				NotifyPropertyChanged("Description")
			End If
		End Set
		Get
			BitsPerSample = _BitsPerSample
		End Get
	End Property
#End Region

#Region "WavFormatTag Property"
    Public Property WavFormatTag As WavFormatTagsEnum
        Set(ByVal value As WavFormatTagsEnum)
            If value <> _WavFormatTag Then
                _WavFormatTag = value
                Edited = True
                NotifyPropertyChanged("WavFormatTag")
                NotifyPropertyChanged("Description")
            End If
        End Set
        Get
            Return _WavFormatTag
        End Get
    End Property
#End Region

#Region "UserData Property"
    Public Property UserData As Object
        Set(value As Object)
            ' Does not set Edited, and Equals, CompareTo and LegacySerialisation ignore this
            ' value, so copies made through that string do not carry it.
            _UserData = value
            NotifyPropertyChanged("UserData")
        End Set
        Get
            Return _UserData
        End Get
    End Property
#End Region

#Region "Description READ ONLY Property"
    Public ReadOnly Property Description As String
		Get
			Return ToString()
		End Get
	End Property
#End Region

	'---------------------------------------------------------------------------------
	'-- Class Functions
	'---------------------------------------------------------------------------------

	'SUB:   ToString()
	'Purpose:   Returns a string Object Describing this object
	'   string must be very flexible to all types of format
	Public Overloads Overrides Function ToString() As String
		' Builds "type; rate Hz; channels; " and then a detail: WAV adds the tag name, coded types
		' add the bitrate only when non-zero, e.g. "mp3; 44,100Hz; Stereo; 128Kbps". Other types
		' give "". Choose is 1-based, so Mono (1) and Stereo (2) map straight to their text, and
		' the rate's digit grouping follows the current culture.
		Dim str As String = ""
		Select Case Me.FormatType
			Case AudioFormat.FormatTypeEnum.Wav
                str = "Windows WAV; " & FormatNumber(CInt(_SampleRate), 0, TriState.UseDefault, TriState.UseDefault, TriState.True) & "Hz; " & Choose(CInt(_Channels), "Mono", "Stereo") & "; "
				Select Case WavFormatTag
					Case AudioFormat.WavFormatTagsEnum.PCM
						str = str & "PCM"
					Case AudioFormat.WavFormatTagsEnum.IMA_ADPCM
						str = str & "IMA ADPCM"
					Case Else
						' The enum is concatenated as its number, so a tag of 2 gives "(2)".
						str = str & "Unknown WAV Format Tag (" & WavFormatTag & ")"
				End Select

			Case AudioFormat.FormatTypeEnum.Ogg
                str = "OGG Vorbis; " & FormatNumber(CInt(_SampleRate), 0, TriState.UseDefault, TriState.UseDefault, TriState.True) & "Hz; " & Choose(CInt(_Channels), "Mono", "Stereo") & "; "
				If _BitRate <> 0 Then
					str = str & _BitRate & "Kbps"
				End If

			Case AudioFormat.FormatTypeEnum.Mp3
                str = "mp3; " & FormatNumber(CInt(_SampleRate), 0, TriState.UseDefault, TriState.UseDefault, TriState.True) & "Hz; " & Choose(CInt(_Channels), "Mono", "Stereo") & "; "
				If _BitRate <> 0 Then
					str = str & _BitRate & "Kbps"
				End If

			Case AudioFormat.FormatTypeEnum.Opus
                str = "Opus; " & FormatNumber(CInt(_SampleRate), 0, TriState.UseDefault, TriState.UseDefault, TriState.True) & "Hz; " & Choose(CInt(_Channels), "Mono", "Stereo") & "; "
				If _BitRate <> 0 Then
					str = str & _BitRate & "Kbps"
				End If

			Case AudioFormat.FormatTypeEnum.Mp2
                str = "MPEG 2; " & FormatNumber(CInt(_SampleRate), 0, TriState.UseDefault, TriState.UseDefault, TriState.True) & "Hz; " & Choose(CInt(_Channels), "Mono", "Stereo") & "; "
				If _BitRate <> 0 Then
					str = str & _BitRate & "Kbps"
				End If

			Case Else
				str = ""
		End Select
		Return str
	End Function

#Region "LegacySerialisation property - LEFT FOR COMPATIBILITY ONly"
    Property LegacySerialisation As String
		Set
			' Val reads the leading number and gives 0 for a missing or non-numeric section.
			' Below, 0 means the current value is kept.
			Dim newSampleRate As Integer = Val(GetStringSection2(Value, "SampleRate", "=", False, " ", True))
			Dim newChannels As Integer = Val(GetStringSection2(Value, "Channels", "=", False, " ", True))
			Dim newBitRate As Integer = Val(GetStringSection2(Value, "BitRate", "=", False, " ", True))
			' The type is applied before the rate, so when it becomes Opus the later SampleRate
			' assignment is forced to 48,000 Hz.
			Select Case GetStringSection2(Value, "FormatType", "=", False, " ", True).ToUpper()
				Case "WAV"
					If _FormatType <> AudioFormat.FormatTypeEnum.Wav Then
						FormatType = AudioFormat.FormatTypeEnum.Wav
					End If
					' The tag is read only for WAV strings, and a 0 keeps the existing tag.
					Dim wft As WavFormatTagsEnum = Val(GetStringSection2(Value, "WAVFormatTag", "=", False, " ", True))
					If wft > 0 Then
						WavFormatTag = wft
					End If

				Case "MP2"
					If _FormatType <> AudioFormat.FormatTypeEnum.Mp2 Then
						FormatType = AudioFormat.FormatTypeEnum.Mp2
					End If

				Case "MP3"
					If _FormatType <> AudioFormat.FormatTypeEnum.Mp3 Then
						FormatType = AudioFormat.FormatTypeEnum.Mp3
					End If

                Case "OPUS"
                    If _FormatType <> AudioFormat.FormatTypeEnum.Opus Then
                        FormatType = AudioFormat.FormatTypeEnum.Opus
                    End If

                Case "OGG"
                    If _FormatType <> AudioFormat.FormatTypeEnum.Ogg Then
						FormatType = AudioFormat.FormatTypeEnum.Ogg
					End If

				Case Else
					' An unknown or absent FormatType section sets the field directly, with no
					' PropertyChanged or Edited. A None, MfCompatible or other type reaches a copy
					' this way, because the getter writes no FormatType section for it.
					_FormatType = AudioFormat.FormatTypeEnum.None

			End Select
			' Each value goes through its property, so only real changes mark the format Edited.
			' BitsPerSample is not in the string and is never changed here.
			If newSampleRate > 0 Then SampleRate = newSampleRate
			If newChannels > 0 Then Channels = newChannels
			If newBitRate > 0 Then BitRate = newBitRate
		End Set
		Get
			' Writes FormatType only for the five native types, SampleRate and Channels as
			' integers, BitRate whenever HasBitRate (even 0, which the setter then ignores), and
			' WAVFormatTag only for WAV. The setter reads back the same keys.
			Dim sbld As New Text.StringBuilder
			Select Case Me.FormatType
				Case AudioFormat.FormatTypeEnum.Wav : AddStringSection2(sbld, "FormatType", "WAV", "=", False, " ")
				Case AudioFormat.FormatTypeEnum.Ogg : AddStringSection2(sbld, "FormatType", "OGG", "=", False, " ")
				Case AudioFormat.FormatTypeEnum.Mp2 : AddStringSection2(sbld, "FormatType", "MP2", "=", False, " ")
				Case AudioFormat.FormatTypeEnum.Mp3 : AddStringSection2(sbld, "FormatType", "MP3", "=", False, " ")
                Case AudioFormat.FormatTypeEnum.Opus : AddStringSection2(sbld, "FormatType", "OPUS", "=", False, " ")
            End Select

            AddStringSection2(sbld, "SampleRate", CType(_SampleRate, Integer).ToString("d"), "=", False, " ")
            AddStringSection2(sbld, "Channels", CType(_Channels, Integer).ToString("d"), "=", False, " ")
			If HasBitRate Then
                AddStringSection2(sbld, "BitRate", (Me._BitRate).ToString("d"), "=", False, " ")
            End If
            If Me.FormatType = AudioFormat.FormatTypeEnum.Wav Then
                AddStringSection2(sbld, "WAVFormatTag", CType(_WavFormatTag, Integer).ToString("d"), "=", False, " ")
			End If
			Return sbld.ToString()
		End Get
	End Property
#End Region

	''' <summary>
	''' Dictionary.Add throws when a key already exists, so neither dictionary may already hold
	''' these keys; either argument may be Nothing to skip it. The numeric formatType is the enum's
	''' bit value, e.g. Mp3 gives 4.
	''' </summary>
	Public Sub FillMetricsDictionaries(ByVal props As Dictionary(Of String, String), ByVal metrics As Dictionary(Of String, Double))
		'stringvalues
		If Not props Is Nothing Then
			props.Add("formatType", FormatType.ToString)
		End If
		'numeric values
		If Not metrics Is Nothing Then
			metrics.Add("formatType", CDbl(FormatType))
			metrics.Add("sampleRate", CDbl(SampleRate))
			metrics.Add("channels", CDbl(Channels))
			metrics.Add("bitRate", CDbl(Me.BitRate))
		End If
	End Sub

#Region "format chooser dialog function"
    Public Function ShowFormatChooser(Optional ByVal allowedFormatTypes As FormatTypeEnum = FormatTypeEnum.All,
                                      Optional ByVal flags As FormatChooserSectionEnum = FormatChooserSectionEnum.FF_ALL) As Boolean
        ' Delegates with no element to center over.
        Return ShowFormatChooser(Nothing, allowedFormatTypes, flags)
    End Function

    Public Function ShowFormatChooser(ByVal centerOverElement As FrameworkElement,
                                      Optional ByVal allowedFormatTypes As FormatTypeEnum = FormatTypeEnum.All,
                                      Optional ByVal flags As FormatChooserSectionEnum = FormatChooserSectionEnum.FF_ALL) As Boolean
		___BRDebug.EnterMethod("AllowedFormatTypes: " & "&H" & Hex(allowedFormatTypes) & ", &H" & Hex(flags))

		Dim dlg As New ChooseAudioFormatWindow
		With dlg
			.SetAllowedFormatTypes(allowedFormatTypes)
			' This instance is handed to the dialog only if its bit lies inside the allowed set;
			' e.g. with All (6) and an Ogg format (8), 6 And 8 = 0, so the dialog is not given
			' this instance.
			If (allowedFormatTypes And Me.FormatType) = Me.FormatType Then
				.AudioFormat = Me
			End If
            .SetSectionFlags(flags)
            Using New HelperWpf.WindowCenterer(dlg, centerOverElement)
                .ShowDialog()
                ' DialogResult is a nullable Boolean, and a window closed without a result gives
                ' Nothing, which If treats as False. On acceptance the values come in through
                ' CopyFrom, so only fields carried by LegacySerialisation change. The result is
                ' set by assigning to the function name.
                If .DialogResult Then
                    CopyFrom(.AudioFormat)
                    ShowFormatChooser = True
                Else
                    ShowFormatChooser = False
                End If
            End Using
            .Close()
        End With
        dlg = Nothing
		___BRDebug.ExitMethod()
	End Function
#End Region

#Region "CopyFrom FUNCTION"
	''' <summary>
	''' Copies by parsing the other instance's LegacySerialisation, so BitsPerSample and UserData
	''' are not copied and a bitrate of 0 keeps the current one. Copied values raise events and set
	''' Edited just as hand-set values do. Returns False only for Nothing.
	''' </summary>
	Public Function CopyFrom(audioFormat As AudioFormat) As Boolean
		If audioFormat Is Nothing Then Return False
		With audioFormat
			Me.LegacySerialisation = .LegacySerialisation
		End With
		Return True
	End Function
#End Region

#Region "Deep and Shallow copy functions"
	'GetCopy returns a copy of an Audioformat class (new object with cloned values)
    Public Function GetCopy() As AudioFormat
        ' The new instance starts from the default constructor's WAV, 44,100 Hz, stereo, 16-bit
        ' values and takes whatever the string carries. So BitsPerSample is always 16 in the copy,
        ' and a WAV source's BitRate is not copied.
        Dim retFormat = New AudioFormat
        retFormat.LegacySerialisation = Me.LegacySerialisation
        Return retFormat
    End Function

#End Region

	''' <summary>
	''' Runs once before the class is first used, so the debug helper is initialized before
	''' ShowFormatChooser calls it.
	''' </summary>
	Shared Sub New()
		___BRDebug.InitDebug(Nothing)
	End Sub

	''' <summary>
	''' Sets fields directly, so a default instance starts with Edited False and raises no events.
	''' </summary>
	Sub New()
		_FormatType = FormatTypeEnum.Wav
		_Channels = ChannelsEnum.Stereo
		_SampleRate = SamplerateEnum.FQ_44_KHZ
		_BitsPerSample = 16
		_WavFormatTag = WavFormatTagsEnum.PCM
		_Edited = False
	End Sub

	''' <summary>
	''' These constructors skip the defaults above and go through the setters from zeroed fields,
	''' with only the WAV tag preset to PCM. So any non-zero argument marks the instance Edited, and
	''' BitsPerSample stays 0. FormatType is set first, so an Opus type forces the rate to 48,000
	''' Hz.
	''' </summary>
	Sub New(ByVal formatType As FormatTypeEnum,
			ByVal samplerate As SamplerateEnum,
			ByVal channels As ChannelsEnum)
		Me.FormatType = formatType
		Me.SampleRate = samplerate
		Me.Channels = channels
	End Sub

	Sub New(ByVal formatType As FormatTypeEnum,
			ByVal samplerate As SamplerateEnum,
			ByVal channels As ChannelsEnum,
			ByVal bitrate As BitRateEnum)
		Me.FormatType = formatType
		Me.SampleRate = samplerate
		Me.Channels = channels
		Me.BitRate = bitrate
	End Sub

    Public Shared Function ReadFromAudioFile(ByVal audioFilename As String) As AudioFormat
		'---------------------------------------------------------------------------------------
		'- Returns an audio format from the detected properties of an existing audio file.
		'---------------------------------------------------------------------------------------
		Dim par As AudioFormat
		' Returns Nothing for a missing file, for a Status of 0 after opening, or for any
		' exception from the library.
		If Not (IO.File.Exists(audioFilename)) Then Return Nothing
		Dim quarera As New QuareRaAUDIOFILE2Lib.AudioFile2
		Try
			quarera.OpenFile(audioFilename, QuareRaAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, QuareRaAUDIOFILE2Lib.FlagOpen.READ)
			If quarera.Status <> 0 Then
				' The type comes from the file name's extension, not from the file's contents; the
				' rate and channel count come from the library.
				par = New AudioFormat(
					GetAudioFormatTypeFromFileExtension(audioFilename),
					quarera.Frequency,
					quarera.nChannels)

				' Converts the bitrate to kilobits, e.g. 128,000 becomes 128. The WAV tag is taken
				' only when the extension gave Wav.
				par.BitRate = quarera.Bitrate / 1000
				par.BitsPerSample = quarera.BitsPerSample
				If par.FormatType = AudioFormat.FormatTypeEnum.Wav Then
					par.WavFormatTag = quarera.FormatTag
				End If
				quarera.CloseFile()
				Return par
			End If
		Catch ex As Exception
			'assume that it didnt open
			Return Nothing
		End Try
		Return Nothing
	End Function

	Public Overrides Function Equals(obj As Object) As Boolean
		' Compares the same fields as CompareTo. The WAV tag matters only when both formats are
		' WAV, and UserData is never compared.
		Dim af As AudioFormat = TryCast(obj, AudioFormat)
		If af Is Nothing Then Return False

		With af
			If .FormatType <> _FormatType Then Return False
			If .FormatType = FormatTypeEnum.Wav And .WavFormatTag <> Me._WavFormatTag Then Return False
			If .Channels <> Me._Channels Then Return False
			If .BitsPerSample <> _BitsPerSample Then Return False
			If .BitRate <> _BitRate Then Return False
			If .SampleRate <> _SampleRate Then Return False
			Return True
		End With
	End Function

	Public Function CompareTo(ByVal other As AudioFormat) As Integer Implements IComparable(Of AudioFormat).CompareTo
		' Orders by type, sample rate, channels, bitrate, bits per sample and, for WAV, the format
		' tag. Returns 0 exactly when Equals is True. Any instance sorts after Nothing.
		If other Is Nothing Then Return 1
		Dim c As Integer = _FormatType.CompareTo(other.FormatType)
		If c = 0 Then c = _SampleRate.CompareTo(other.SampleRate)
		If c = 0 Then c = _Channels.CompareTo(other.Channels)
		If c = 0 Then c = _BitRate.CompareTo(other.BitRate)
		If c = 0 Then c = _BitsPerSample.CompareTo(other.BitsPerSample)
		If c = 0 AndAlso _FormatType = FormatTypeEnum.Wav Then c = _WavFormatTag.CompareTo(other.WavFormatTag)
		Return c
	End Function
End Class
