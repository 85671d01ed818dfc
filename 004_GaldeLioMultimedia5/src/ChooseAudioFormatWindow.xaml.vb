' Backs a dialog where the user picks an audio format type, a sample rate and a bit rate for the
' AudioFormat it holds, and exposes each set of choices as a bindable collection with
' PropertyChanged notifications. Assigning AudioFormat stores the result of GetCopy, then fills
' the sample-rate list and then the bit-rate list. Changing AudioFormatType, or the held format's
' SampleRate or Channels, rebuilds the bit-rate list. For MPEG and Ogg Vorbis, that list comes
' from availability queries on _NctAudioFile. AudioFormat must be assigned before AudioFormatType
' or SelectedBitRate is set, because their setters use _AudioFormat without a Nothing check.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows

Class ChooseAudioFormatWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' FillBitrates sets this while it replaces the bit-rate list. Any SelectedBitRate assignment
    ''' made during that swap then updates only the selection, not the format's BitRate.
    ''' </summary>
    Private Property _UpdatingBitRate As Boolean
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' FillBitrates asks this object which MPEG and Ogg Vorbis bit rates are available at the
    ''' current sample rate and channel count. It is created once per window in the constructor.
    ''' </summary>
    Private _NctAudioFile As PSqAUDIOFILE2Lib.AudioFile2

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        Call InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _NctAudioFile = New PSqAUDIOFILE2Lib.AudioFile2()
    End Sub

    ''' <summary>
    ''' Starts as FF_ALL, and each CanEdit property tests its own bit of this mask.
    ''' </summary>
    Private _FormatChooserSectionFlags As AudioFormat.FormatChooserSectionEnum = AudioFormat.FormatChooserSectionEnum.FF_ALL

    ''' <summary>
    ''' The three CanEdit properties are computed from this mask and have no setters, so their
    ''' notifications must be raised here by hand.
    ''' </summary>
    Friend Sub SetSectionFlags(flags As AudioFormat.FormatChooserSectionEnum)
        _FormatChooserSectionFlags = flags
        NotifyPropertyChanged("CanEditChannels")
        NotifyPropertyChanged("CanEditBitRate")
        NotifyPropertyChanged("CanEditSampleRate")
    End Sub

    Public ReadOnly Property CanEditChannels As Boolean
        Get
            Return CBool(_FormatChooserSectionFlags And AudioFormat.FormatChooserSectionEnum.FF_CHANNELSELECTION)
        End Get
    End Property

    Public ReadOnly Property CanEditBitRate As Boolean
        Get
            Return CBool(_FormatChooserSectionFlags And AudioFormat.FormatChooserSectionEnum.FF_BITRATESELECTION)
        End Get
    End Property

    Public ReadOnly Property CanEditSampleRate As Boolean
        Get
            ' Opus always locks the sample rate, whatever the flags say. The AudioFormatType
            ' setter re-raises this property so the UI picks that up.
            If Me.AudioFormatType = Multimedia5.AudioFormat.FormatTypeEnum.Opus Then Return False
            Return CBool(_FormatChooserSectionFlags And AudioFormat.FormatChooserSectionEnum.FF_SAMPLERATESELECTION)
        End Get
    End Property

    Private _AllowedFormatTypes As AudioFormat.FormatTypeEnum
    ''' <summary>
    ''' Builds AllowedFormats from a bit mask, reading 0 as All. It skips the combined members All
    ''' and AllWithOpus and adds every other enum member that shares a bit with the mask, in enum
    ''' order. For example, a mask of Mp3 Or Ogg yields two items, Mp3 then Ogg; a member valued 0
    ''' can never match because And with it gives 0.
    ''' </summary>
    Public Sub SetAllowedFormatTypes(value As AudioFormat.FormatTypeEnum)
        _AllowedFormatTypes = value
        If _AllowedFormatTypes = 0 Then _AllowedFormatTypes = AudioFormat.FormatTypeEnum.All
        Dim CurrentAllowedFormats As New ObservableCollection(Of EnumComboItem)
        For Each tmpvalue As AudioFormat.FormatTypeEnum In [Enum].GetValues(GetType(AudioFormat.FormatTypeEnum))
            If tmpvalue = AudioFormat.FormatTypeEnum.All Then
            ElseIf tmpvalue = AudioFormat.FormatTypeEnum.AllWithOpus Then
            ElseIf (_AllowedFormatTypes And tmpvalue) Then
                CurrentAllowedFormats.Add(New EnumComboItem(tmpvalue))
            End If
        Next
        Me.AllowedFormats = CurrentAllowedFormats

    End Sub
    Private _AllowedFormats As ObservableCollection(Of EnumComboItem)
    Public Property AllowedFormats As ObservableCollection(Of EnumComboItem)
        Get
            Return _AllowedFormats
        End Get
        Set(value As ObservableCollection(Of EnumComboItem))
            ' ObservableCollection compares by reference here. A freshly built collection
            ' therefore always replaces the old one and raises the notification.
            If _AllowedFormats Is Nothing OrElse Not _AllowedFormats.Equals(value) Then
                _AllowedFormats = value
                NotifyPropertyChanged("AllowedFormats")
            End If
        End Set
    End Property

    Public Property AudioFormatType As AudioFormat.FormatTypeEnum
        Get
            If _AudioFormat Is Nothing Then
                Return AudioFormat.FormatTypeEnum.None
            Else
                Return _AudioFormat.FormatType
            End If
        End Get
        Set(value As AudioFormat.FormatTypeEnum)
            ' Only a real change rebuilds the bit rates, because each type has its own list: a
            ' fixed Opus list, an empty Wav list, or a queried MPEG or Ogg Vorbis list.
            If _AudioFormat.FormatType.Equals(value) = False Then
                _AudioFormat.FormatType = value
                FillBitrates()
                NotifyPropertyChanged("CanEditSampleRate")
                NotifyPropertyChanged("AudioFormatType")
            End If
        End Set
    End Property


    Private _AllowedBitRates As ObservableCollection(Of EnumComboItem)
    Public Property AllowedBitRates As ObservableCollection(Of EnumComboItem)
        Get
            Return _AllowedBitRates
        End Get
        Set(value As ObservableCollection(Of EnumComboItem))
            If _AllowedBitRates Is Nothing OrElse Not _AllowedBitRates.Equals(value) Then
                _AllowedBitRates = value
                NotifyPropertyChanged("AllowedBitRates")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds AllowedBitRates from the held format's type, sample rate and channels, then
    ''' reselects a bit rate. Opus gets a fixed list from 32 to 256 kbps and Wav gets an empty list.
    ''' MP2, MP3 and Ogg get the enum members that pass their checks, and any other type gets every
    ''' enum member.
    ''' </summary>
    Private Sub FillBitrates()
        If _AudioFormat IsNot Nothing Then
            Dim CurrentAllowedBitrates As New ObservableCollection(Of EnumComboItem)
            With _AudioFormat
                Select Case .FormatType
                    Case AudioFormat.FormatTypeEnum.Opus
                        CurrentAllowedBitrates.Add(New EnumComboItem(AudioFormat.BitRateEnum.Br32Kbps))
                        CurrentAllowedBitrates.Add(New EnumComboItem(AudioFormat.BitRateEnum.Br64Kbps))
                        CurrentAllowedBitrates.Add(New EnumComboItem(AudioFormat.BitRateEnum.Br96Kbps))
                        CurrentAllowedBitrates.Add(New EnumComboItem(AudioFormat.BitRateEnum.Br128Kbps))
                        CurrentAllowedBitrates.Add(New EnumComboItem(AudioFormat.BitRateEnum.Br192Kbps))
                        CurrentAllowedBitrates.Add(New EnumComboItem(AudioFormat.BitRateEnum.Br256Kbps))
                    Case AudioFormat.FormatTypeEnum.Wav
                    Case Else
                        'VORBIS OGG UND MPG
                        Dim _IsMpeg As Boolean = .FormatType = AudioFormat.FormatTypeEnum.Mp2 Or .FormatType = AudioFormat.FormatTypeEnum.Mp3
                        Dim _IsVorbisOgg As Boolean = .FormatType = AudioFormat.FormatTypeEnum.Ogg
                        Dim _isOggOpus As Boolean = .FormatType = AudioFormat.FormatTypeEnum.Opus
                        ' Each enum member starts enabled and is dropped only by the checks below.
                        For Each tmpBitrate As AudioFormat.BitRateEnum In [Enum].GetValues(GetType(AudioFormat.BitRateEnum))
                            Dim curEnabled As Boolean = True
                            If _IsMpeg = True Then
                                ' Stereo MP3 at 96 kbps and MP2 at 80 kbps are excluded without
                                ' asking _NctAudioFile. Every other MPEG rate depends on
                                ' IsFormatMpegAvailable for the current sample rate and channels.
                                If .FormatType = AudioFormat.FormatTypeEnum.Mp3 And tmpBitrate = AudioFormat.BitRateEnum.Br96Kbps And .Channels = AudioFormat.ChannelsEnum.Stereo Then
                                    'DISABLE Because 96 Kbps Is not allowed For 2Channel MP3
                                    curEnabled = False
                                ElseIf .FormatType = AudioFormat.FormatTypeEnum.Mp2 And tmpBitrate = AudioFormat.BitRateEnum.Br80Kbps Then
                                    curEnabled = False
                                Else
                                    If _NctAudioFile.IsFormatMpegAvailable(.SampleRate, tmpBitrate, .Channels) = False Then
                                        curEnabled = False
                                    End If
                                End If
                            ElseIf _IsVorbisOgg = True And _NctAudioFile.IsFormatOggVorbisAvailable(.SampleRate, .Channels, tmpBitrate, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE) = False Then
                                ' The Ogg Vorbis query passes BR_NONE for its last two arguments,
                                ' so only the candidate rate varies between calls.
                                curEnabled = False
                            ElseIf _isOggOpus = True And (tmpBitrate = AudioFormat.BitRateEnum.BrNone Or tmpBitrate > 256) Then
                                'Opus bietet die feste Opsäce 8 16 32 64 96 128 192 256 320 384 512  kBit. 
                                curEnabled = False
                            End If
                            If curEnabled Then CurrentAllowedBitrates.Add(New EnumComboItem(tmpBitrate))
                        Next
                End Select
                ' The flag stays set only around the list and ItemsSource swap. Any
                ' SelectedBitRate assignment triggered while the combo box's items change leaves
                ' the format's BitRate untouched.
                Me._UpdatingBitRate = True
                Me.AllowedBitRates = CurrentAllowedBitrates
                Me.BitrateCombo.ItemsSource = Me.AllowedBitRates
                Me._UpdatingBitRate = False
                ' By now the flag is cleared, so the selection made here is written back into the
                ' format's BitRate. Formats without a bit rate skip the reselection entirely.
                If .HasBitRate = True Then
                    Dim SetOne As Boolean = False
                    ' Exceptions while matching are swallowed, which leaves SetOne False so the
                    ' fallback below still runs.
                    Try
                        For Each tmpBitrate As EnumComboItem In CurrentAllowedBitrates
                            If Val(tmpBitrate.EnumValue).Equals(.BitRate) Then
                                Me.SelectedBitRate = .BitRate
                                SetOne = True
                                Exit For
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                    ' Falls back to the last list entry, which for Opus is 256 kbps, and writes it
                    ' into the format. Last needs a non-empty list.
                    If SetOne = False Then
                        'BitRate not Found, Change Format, Select at least highest BitRate
                        Me.SelectedBitRate = CurrentAllowedBitrates.Last.EnumValue
                    End If
                End If
            End With
        End If
    End Sub

    Private _AllowedSampleRates As ObservableCollection(Of EnumComboItem)
    Public Property AllowedSampleRates As ObservableCollection(Of EnumComboItem)
        Get
            Return _AllowedSampleRates
        End Get
        Set(value As ObservableCollection(Of EnumComboItem))
            If _AllowedSampleRates Is Nothing OrElse Not _AllowedSampleRates.Equals(value) Then
                _AllowedSampleRates = value
                NotifyPropertyChanged("AllowedSampleRates")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Offers the same five rates, 8 to 48 kHz, for every format type. Only the AudioFormat setter
    ''' calls this.
    ''' </summary>
    Private Sub FillSampleRates()
        If _AudioFormat IsNot Nothing Then
            Dim CurrentAllowedSampleRates As New ObservableCollection(Of EnumComboItem)
            CurrentAllowedSampleRates.Add(New EnumComboItem(AudioFormat.SamplerateEnum.FQ_8_KHZ))
            CurrentAllowedSampleRates.Add(New EnumComboItem(AudioFormat.SamplerateEnum.FQ_11_KHZ))
            CurrentAllowedSampleRates.Add(New EnumComboItem(AudioFormat.SamplerateEnum.FQ_22_KHZ))
            CurrentAllowedSampleRates.Add(New EnumComboItem(AudioFormat.SamplerateEnum.FQ_44_KHZ))
            CurrentAllowedSampleRates.Add(New EnumComboItem(AudioFormat.SamplerateEnum.FQ_48_KHZ))
            Me.AllowedSampleRates = CurrentAllowedSampleRates
        End If
    End Sub

    ''' <summary>
    ''' Declared WithEvents, so assigning a new object here also moves the PropertyChanged handler
    ''' to it.
    ''' </summary>
    Private WithEvents _AudioFormat As AudioFormat
    Public Property AudioFormat As AudioFormat
        Get
            Return _AudioFormat
        End Get
        Set(value As AudioFormat)
            ' Nothing is replaced by a new default AudioFormat. Sample rates are filled before bit
            ' rates, and FillBitrates may already change the held BitRate before the AudioFormat
            ' notification goes out.
            Dim val As AudioFormat
            If value Is Nothing Then
                val = New AudioFormat
            Else
                val = value.GetCopy
            End If
            _AudioFormat = val
            NotifyPropertyChanged("AudioFormatType")
            FillSampleRates()
            FillBitrates()
            NotifyPropertyChanged("AudioFormat")
        End Set
    End Property

    ''' <summary>
    ''' Only SampleRate and Channels are inputs to the availability checks, so only they rebuild the
    ''' list. BitRate changes written by SelectedBitRate therefore do not loop back here.
    ''' </summary>
    Private Sub _AudioFormat_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _AudioFormat.PropertyChanged
        If e.PropertyName.Equals("SampleRate", StringComparison.InvariantCultureIgnoreCase) Or e.PropertyName.Equals("Channels", StringComparison.InvariantCultureIgnoreCase) Then
            FillBitrates()
        End If
    End Sub
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Me.DialogResult = True
    End Sub


    Private _SelectedBitrate As AudioFormat.BitRateEnum
    Public Property SelectedBitRate As AudioFormat.BitRateEnum
        Get
            Return _SelectedBitrate
        End Get
        Set(value As AudioFormat.BitRateEnum)
            _SelectedBitrate = value
            ' While _UpdatingBitRate is set, only the selection field changes. Otherwise the value
            ' goes straight into the format's BitRate.
            If _UpdatingBitRate = False Then _AudioFormat.BitRate = _SelectedBitrate
            NotifyPropertyChanged("SelectedBitRate")
        End Set
    End Property

End Class
