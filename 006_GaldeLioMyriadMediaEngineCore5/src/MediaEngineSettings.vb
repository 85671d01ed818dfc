' Holds the media engine's player and audio-device settings, keeps them through data-contract
' serialization or an XML file, and can pick playback and record devices from the sound hardware
' present. The NumberPlayers setter keeps the Players dictionary keyed 1 to N, and most methods
' rely on that to index players by number. AutoSetupDevices walks the playback devices that
' PsStreamWas4 reports and passes the first recognised name to one of the ASUse functions. When
' none of them succeeds it falls back to a generic channel-by-channel assignment, then fills any
' unassigned players and derives the edit and record devices. Device ids of 1000 and above encode
' a playback device and channel as 1000 + device * 100 + channel, which GetPlaybackDeviceName
' decodes.
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Multimedia5.Multimedia5Shared
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Windows.Media

<DataContract>
Partial Public Class MediaEngineSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised through NotifyPropertyChanged by each setter below, so bindings refresh when a
    ''' setting changes.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Takes the property name as a plain string, so a renamed property must also have its string
    ''' updated or listeners will watch the wrong name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Unknown is declared first, so its value is 0. AutoSetupDevices, ASUseEcho and ASUseDelta
    ''' test these values with "If SoundDevice Then", where any non-zero member counts as true and
    ''' means a card was recognised.
    ''' </summary>
    Private Enum KnownSoundDevicesEnum
        Unknown
        EchoAudio4Channel
        EchoAudio3Channel
        Delta44
        Delta1010
        Edirol101
        OctaCapture
        DuoCapture
        Asi
        Delta1010Lt
        Axia
        Dante
        Lynx
        FastTrack
        DRAirLite
        VirtualAudioCable
    End Enum

    ''' <summary>
    ''' Each member has an explicit integer, so reordering or inserting members does not change the
    ''' number a stored value maps to.
    ''' </summary>
    Public Enum LoadProfileAppTypeEnum
        Playout = 0
        RemoteEngineHost = 1
        StandaloneSmoothEdit = 2
        Rvt = 3
        MediaBrowser = 4
        Schedule = 5
        PlayoutEngine = 6
        PlayoutSplit = 7
    End Enum

    ''' <summary>
    ''' Every construction path, including the player-range overload, starts from the values that
    ''' SetupDefaults gives.
    ''' </summary>
    Public Sub New()
        SetupDefaults()
    End Sub

    ''' <summary>
    ''' Sets the allowed player range that AutoSetupDevices and the ASUse functions apply when they
    ''' choose NumberPlayers.
    ''' </summary>
    Public Sub New(minimumPlayers As Integer, maximumPlayers As Integer)
        Me.New
        ' An inverted range is reported to the user but not rejected. The two assignments below
        ' still produce a usable range.
        If maximumPlayers < minimumPlayers Then
            MessageBox.Show("Please contact GaldeLio and report that this application is attempting to set MaxNumberPlayers(" & maximumPlayers & ") less than MinNumberPlayers (" & minimumPlayers & ")", "Audio Settings Initialisation", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        ' Negative minimums become 0, and the maximum is never allowed below the minimum. For
        ' example, (4, 2) shows the message and gives MinPlayers = 4 and MaxPlayers = 4, while
        ' (-3, 6) gives 0 and 6.
        _MinPlayers = Math.Max(0, minimumPlayers)
        _MaxPlayers = Math.Max(_MinPlayers, maximumPlayers)
    End Sub

    ''' <summary>
    ''' The data-contract serializer does not run constructors, so this hook calls SetupDefaults
    ''' before any member is read in. It works on the backing state directly so that no property
    ''' setter logic runs against half-built objects.
    ''' </summary>
    <OnDeserializing> Friend Sub OnDeserializingMethod(context As StreamingContext)
        'To setup the dictionaries we don't set the public properties
        SetupDefaults()
        ' The media-type list is emptied so that it holds only the entries read from the stream,
        ' not the defaults plus the stored ones.
        PlayerOrders.MediaTypes.Clear()
    End Sub

    ''' <summary>
    ''' Runs after every data member has been assigned and repairs the links between them.
    ''' </summary>
    <OnDeserialized> Friend Sub OnDeserializedMethod(context As StreamingContext)
        'Make sure that we have all the Players defined in the Players Dictionary
        If _Players.Count <> NumberPlayers Then
            ' Assigning the property to itself runs the setter again. Because the setter compares
            ' against _Players.Count, a dictionary that does not match the stored count gets
            ' players 1 to N added and any keys above N removed.
            NumberPlayers = NumberPlayers
        End If
        'MediaTypes will either be empty (pre version 3.1.4) or correct as new fields will not be set, resulting in the type and priority being incorrect
        'If so, make sure it is blank, otherwise reset the priorities
        PlayerOrders.CheckMediaTypesValid()
    End Sub

    Private _ManualPlayerAssignment As Boolean
    Private _MinPlayers As Integer
    Private _MaxPlayers As Integer
    Private _NumberPlayers As Integer

    ''' <summary>
    ''' With EmitDefaultValue False, a False value is left out of the serialized data and reads back
    ''' as the default.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)> Public Property ManualPlayerAssignment As Boolean
        Get
            Return _ManualPlayerAssignment
        End Get
        Set(value As Boolean)
            ' Only a real change is stored and announced, so setting the same value twice raises
            ' no PropertyChanged.
            If _ManualPlayerAssignment.Equals(value) = False Then
                _ManualPlayerAssignment = value
                NotifyPropertyChanged("ManualPlayerAssignment")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only. It is only set by the range constructor, which keeps it at 0 or above.
    ''' </summary>
    Public ReadOnly Property MinPlayers As Integer
        Get
            Return _MinPlayers
        End Get
    End Property
    ''' <summary>
    ''' Read-only. The range constructor keeps it at or above MinPlayers. AutoSetupDevices and the
    ''' ASUse functions use it as the upper bound for NumberPlayers.
    ''' </summary>
    Public ReadOnly Property MaxPlayers As Integer
        Get
            Return _MaxPlayers
        End Get
    End Property
    ''' <summary>
    ''' Setting this property resizes Players so that its keys run from 1 to the new value. Every
    ''' method that indexes _Players.Item(n) for n up to NumberPlayers depends on that.
    ''' </summary>
    <DataMember> Public Property NumberPlayers As Integer
        Get
            Return _NumberPlayers
        End Get
        Set(value As Integer)
            ' Negative counts are treated as 0, which clears the dictionary.
            value = Math.Max(0, value)
            ' The comparison is against the dictionary size, not the stored _NumberPlayers. If the
            ' two already agree, nothing changes and no notification is raised.
            If value <> _Players.Count Then
                If value = 0 Then
                    _Players.Clear()
                Else
                    With _Players
                        ' Missing keys from 1 to value are added with a default device of type
                        ' SteroTool, id 0, and the key's text as the name. Existing entries keep
                        ' their settings, so growing from 2 to 4 players adds only keys 3 and 4.
                        For Index As Integer = 1 To value
                            If .ContainsKey(Index) = False Then
                                _Players.Add(Index, New PlayerSettings(MediaDeviceTypeEnum.SteroTool, 0, Index.ToString))
                            End If
                        Next

                        ' The keys are copied with ToList because removing entries while
                        ' enumerating the live key collection would fail. Every key above the new
                        ' count is dropped, so shrinking from 6 to 4 removes keys 5 and 6.
                        For Each Index As Integer In .Keys.ToList
                            If Index > value Then
                                .Remove(Index)
                            End If
                        Next
                    End With
                End If
                ' Listeners get a Players notification both before and after NumberPlayers
                ' changes, so a view bound to either one sees the resized dictionary.
                NotifyPropertyChanged("Players")

                _NumberPlayers = value
                NotifyPropertyChanged("NumberPlayers")

                NotifyPropertyChanged("Players")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keyed by player number starting at 1. The NumberPlayers setter adds and removes entries, and
    ''' the ASUse functions replace each player's device through SetDevice.
    ''' </summary>
    <DataMember> Public Property Players As New ObservableDictionary(Of Integer, PlayerSettings)

    ''' <summary>
    ''' Created when the field is declared. The MediaDevices setter can replace it, and
    ''' AutoSetupDevices and the ASUse functions write its record and edit device numbers.
    ''' </summary>
    Private _MediaDevices As New MediaDevicesSettings

    ''' <summary>
    ''' The setter always raises PropertyChanged, even when the same object is assigned again.
    ''' </summary>
    <DataMember> Public Property MediaDevices As MediaDevicesSettings
        Get
            Return _MediaDevices
        End Get
        Set(value As MediaDevicesSettings)
            _MediaDevices = value
            NotifyPropertyChanged("MediaDevices")
        End Set
    End Property

    ''' <summary>
    ''' Turns a stored device number into a display name, using the same number ranges that
    ''' AutoSetupDevices writes into player DeviceId.
    ''' </summary>
    Public Function GetPlaybackDeviceName(deviceIndex As Long) As String
        Select Case deviceIndex
            ' -1 is passed straight to the wave-out name lookup rather than treated as "no
            ' device".
            Case -1
                Return MultimediaApi.GetWaveOutDeviceName(-1)
            ' 0 to 49 are direct wave-out device indices, passed through unchanged.
            Case 0 To 49
                'Direct WaveOut device
                Return MultimediaApi.GetWaveOutDeviceName(deviceIndex)
            ' The whole 100 to 149 range gets one fixed label, with no per-device lookup.
            Case 100 To 149
                Return "Digigram"
            ' Ids 1000 to 9999 hold a device and a channel. For example, 1203 gives (1203 - 1000)
            ' \ 100 = 2 as the device and 203 Mod 100 = 3 as the channel.
            Case 1000 To 9999
                Dim WasDevice As Integer = (deviceIndex - 1000) \ 100
                Dim WasChannel As Integer = (deviceIndex - 1000) Mod 100
                ' A decoded device beyond the playback devices present now, such as one from a
                ' profile saved on other hardware, gets a descriptive label instead of a lookup.
                If WasDevice >= PsStreamWas4.SS4WAS_GetPlaybackDeviceCount Then
                    Return "Incompatible 'SMX' Device " & deviceIndex
                Else
                    Return PsStreamWas4.GetWasPlayerName(WasDevice, WasChannel, True, True)
                End If
            ' Any other number, such as 50 to 99 or 150 to 999, yields an empty name.
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Saved by the data contract. SaveProfile also writes each of its MediaTypes entries as a
    ''' playerOrder element keyed by ItemType.
    ''' </summary>
    <DataMember> Public Property PlayerOrders As PlayerOrdersSettings

    ''' <summary>
    ''' SaveProfile writes BufferSize and SSDebugMode from this object into the XML.
    ''' </summary>
    <DataMember> Public Property SmoothStream As MyriadSmoothStreamSettings

    Private _NewMedia As NewMediaSettings

    ''' <summary>
    ''' The setter always notifies, and SaveProfile writes the object's RecordMediaLocally and
    ''' AllowNonGlobalFormat values.
    ''' </summary>
    <DataMember> Public Property NewMedia As NewMediaSettings
        Get
            Return _NewMedia
        End Get
        Set(value As NewMediaSettings)
            _NewMedia = value
            NotifyPropertyChanged("NewMedia")
        End Set
    End Property

    ''' <summary>
    ''' Written as the version attribute on the root element in SaveProfile.
    ''' </summary>
    Private Const SETTINGS_VERSION As Single = 5.0
    ''' <summary>
    ''' SaveProfile refuses to write while this is empty, so it must hold a path before a save is
    ''' attempted.
    ''' </summary>
    Private _SettingsFilename As String = ""
    Private _ProfileName As String = ""
    Private _ApplicationType As LoadProfileAppTypeEnum

    ''' <summary>
    ''' Serialized with the data contract but not included in the XML that SaveProfile writes.
    ''' </summary>
    <DataMember> Public Property ProfileName As String
        Get
            Return _ProfileName
        End Get
        Set(value As String)
            ' The Nothing check stops Equals from being called on a null field. When the field is
            ' Nothing, any assignment is stored and announced.
            If _ProfileName Is Nothing OrElse _ProfileName.Equals(value) = False Then
                _ProfileName = value
                NotifyPropertyChanged("ProfileName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the current settings to _SettingsFilename as XML and returns True on success. It
    ''' returns False when no filename is set or when anything throws.
    ''' </summary>
    Public Function SaveProfile() As Boolean
        ___BRDebug.EnterMethod()
        ' With no target file the method leaves before building any XML, and the debug trace
        ' records why.
        If _SettingsFilename = "" Then
            ___BRDebug.ExitMethod("No settings filename")
            Return False
        End If

        ' The XML literal builds one element per player with an index attribute and the
        ' descendants of that player's own Xml. It also writes the four media-device numbers, one
        ' element per player-order media type, and the smooth-stream and new-media values.
        Try

            'v1.3 We are no longer using a DataSet but XElements (with Xml Literals)
            Dim NewXml = <mediaEngineSettings version=<%= SETTINGS_VERSION %>>
                             <manualPlayerAssignment><%= _ManualPlayerAssignment %></manualPlayerAssignment>
                             <numberPlayers><%= _NumberPlayers %></numberPlayers>
                             <players>
                                 <%= From p In _Players Select <player index=<%= p.Key %>>
                                                                   <%= p.Value.Xml.Descendants %>
                                                               </player> %>
                             </players>
                             <mediaDevices>
                                 <editAudio><%= _MediaDevices.EditAudio %></editAudio>
                                 <recordAudio><%= _MediaDevices.RecordAudio %></recordAudio>
                                 <segEditPlaybackAudio><%= _MediaDevices.SegEditPlaybackAudio %></segEditPlaybackAudio>
                                 <segEditRecordAudio><%= _MediaDevices.SegEditRecordAudio %></segEditRecordAudio>
                             </mediaDevices>
                             <playerOrders><%= From p In _PlayerOrders.MediaTypes Select <playerOrder itemType=<%= p.ItemType %>>
                                                                                             <%= p.Xml.Descendants %>
                                                                                         </playerOrder> %></playerOrders>
                             <smoothStream>
                                 <bufferSize><%= _SmoothStream.BufferSize %></bufferSize>
                                 <ssDebugMode><%= _SmoothStream.SSDebugMode %></ssDebugMode>
                             </smoothStream>
                             <newMedia>
                                 <recordMediaLocally><%= _NewMedia.RecordMediaLocally %></recordMediaLocally>
                                 <allowNonGlobalFormat><%= _NewMedia.AllowNonGlobalFormat %></allowNonGlobalFormat>
                             </newMedia>
                         </mediaEngineSettings>
            ' XElement.Save overwrites any file already at that path.
            NewXml.Save(_SettingsFilename)

            ___BRDebug.ExitMethod()
            Return True

        Catch ex As Exception
            ' Errors are reported and swallowed, so callers must check the Boolean result to know
            ' whether the file was written.
            ___BRDebug.ReportError($"saving the playout settings to '{ _SettingsFilename }'", ex, False)
            ___BRDebug.ExitMethod("Failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Players 1 to 6 each get a fixed packed colour value, which HelperWpf.SetToOaColor converts
    ''' into a WPF Color. Every other index returns DarkGray without that conversion.
    ''' </summary>
    Public Function GetSrmPlayerColour(playerIndex As Integer) As Windows.Media.Color
        Dim PlayerColour As Integer
        Select Case playerIndex
            Case 1 : PlayerColour = &H77BB77
            Case 2 : PlayerColour = &H7777DD
            Case 3 : PlayerColour = &HDD8888
            Case 4 : PlayerColour = &H77CCCC
            Case 5 : PlayerColour = &HBDEDFD
            Case 6 : PlayerColour = &HAAAAAA
            ' Indices of 0, below 0 or above 6 all share this fallback.
            Case Else : Return Colors.DarkGray
        End Select
        Dim NewColour As Windows.Media.Color
        ' NewColour is passed to SetToOaColor to receive the converted colour, and the method
        ' returns that result.
        HelperWpf.SetToOaColor(NewColour, PlayerColour)
        Return NewColour
    End Function

    ''' <summary>
    ''' Gives every player its fixed colour from GetSrmPlayerColour with black text. It always
    ''' returns True.
    ''' </summary>
    Public Function SetPlayersToSrmColours() As Boolean
        ' Walks keys 1 to Count, which relies on the NumberPlayers setter keeping the keys
        ' contiguous from 1.
        For Index As Integer = 1 To _Players.Count
            _Players.Item(Index).Color = GetSrmPlayerColour(Index)
            _Players.Item(Index).TextColor = Colors.Black
        Next
        Return True
    End Function

    ''' <summary>
    ''' Chooses devices for all players from the sound hardware. When setNumberPlayers is True, the
    ''' recognised card may also decide how many players there are. It always returns True, and
    ''' failures during detection are only logged.
    ''' </summary>
    Public Function AutoSetupDevices(setNumberPlayers As Boolean) As Boolean
        ' Short holds the device count that bounds the scan loop below.
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount
        Dim DebugString As String = "Number Suitable Playback Devices=" & WaveCount
        ___BRDebug.Append(DebugString, DebugMode.Normal, DebugIndent.None)
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown
        Try
            Dim WasDeviceName As String
            ' Each device name is matched against the known families in a fixed order. A name that
            ' contains several of the tested substrings goes to the first matching branch.
            For WasDevice As Short = 0 To WaveCount - 1
                WasDeviceName = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, WasDevice, 1)

                ' Every branch follows the same pattern: the ASUse function configures the players
                ' and returns a non-zero enum value when it succeeds, which ends the scan. An
                ' Unknown result lets the loop try the next device.
                If WasDeviceName.IndexOf("(Virtual Audio Cable)", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseVirtualAudioCable(setNumberPlayers)
                    If SoundDevice Then Exit For

                ElseIf WasDeviceName.IndexOf("Lynx", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    Dim WasInCaps As New MultimediaApi.WAVEOUTCAPS
                    ' The capability query uses the wave-out device that PsStreamWas4 maps to this
                    ' playback device.
                    MultimediaApi.waveOutGetDevCaps(PsStreamWas4.FindMatchingWaveOutDeviceWas(WasDevice), WasInCaps, Marshal.SizeOf(WasInCaps))
                    ' The name alone is not enough for this branch. The device's manufacturer id
                    ' and the low byte of its product id must also pass before ASUseLynx runs.
                    If WasInCaps.wMid = &HD4 And (WasInCaps.wPid And &HFFS) > 0 Then
                        SoundDevice = ASUseLynx(setNumberPlayers)
                        If SoundDevice Then Exit For
                    End If
                ElseIf WasDeviceName.IndexOf("Dante", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseDante(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("Axia", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseAxia(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("USB AUDIO  CODEC", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseDRAirLite(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("Layla", StringComparison.InvariantCultureIgnoreCase) >= 0 Or WasDeviceName.IndexOf("AudioFire", StringComparison.InvariantCultureIgnoreCase) >= 0 Or WasDeviceName.IndexOf("Gina", StringComparison.InvariantCultureIgnoreCase) >= 0 Or WasDeviceName.IndexOf("Mia", StringComparison.InvariantCultureIgnoreCase) >= 0 Or WasDeviceName.IndexOf("Echo3G", StringComparison.InvariantCultureIgnoreCase) >= 0 Or WasDeviceName.IndexOf("Darla", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseEcho(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("Output (M-Audio Fast Track", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseFastTrack(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("Delta", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseDelta(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("OCTA-CAPTURE", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseOctaCapture(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("DUO-CAPTURE", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseDuoCapture(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("Edirol", StringComparison.CurrentCultureIgnoreCase) >= 0 Or WasDeviceName.IndexOf("UA-101", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    ' Filled in by GetNumberSuitableWaveOutDevices.
                    Dim HasSeparatedPorts As Integer = 0
                    'Check if the Edirol is configured correctly
                    If WasDeviceName.IndexOf("UA-101", StringComparison.CurrentCultureIgnoreCase) >= 0 And MultimediaApi.GetNumberSuitableWaveOutDevices(AudioFormat.SamplerateEnum.FQ_44_KHZ, AudioFormat.ChannelsEnum.Stereo, HasSeparatedPorts) < 4 Then
                        MessageBox.Show("An Edirol UA-101 has been detected, but it is not set to use 'Separated Ports'" & vbLf & vbLf & "Please open the Edirol Control Panel and click 'Driver Menu'>Driver Settings'>'Use Separated Ports' and then restart this application", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit For
                    End If
                    SoundDevice = ASUseEdirol101(setNumberPlayers)
                    If SoundDevice Then Exit For
                ElseIf WasDeviceName.IndexOf("- ASI", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    SoundDevice = ASUseASI(setNumberPlayers)
                    If SoundDevice Then Exit For
                End If
            Next WasDevice
        Catch ex As Exception
            ' An exception ends the scan but not the method. SoundDevice keeps whatever value it
            ' had, so the fallback may still run.
            ___BRDebug.ReportError("automatically checking the available audio devices", ex, False)
        End Try

        ' Counts players that the fallback has assigned. It is used later to fill the remaining
        ' players.
        Dim PlayerIndex As Integer = 0
        ' Converting the enum to Boolean makes Unknown (0) the only value that triggers the
        ' generic assignment.
        If SoundDevice = False Then
            'None of the known devices were found. Try to find suitable digital devices first
            Dim WasDeviceName As String
            Dim foundDigitals As Boolean
            ' First pass: find the first playback device with more than one output whose name does
            ' not match the Like pattern, and spread the players across its channels.
            For WasDevice As Integer = 0 To PsStreamWas4.SS4WAS_GetPlaybackDeviceCount - 1
                WasDeviceName = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, WasDevice, 1)
                ' This parses as (name Like "*digital*") = False, so only names without a match go
                ' on to the channel check.
                If WasDeviceName Like "*digital*" = False Then
                    Dim NumChannels As Integer = PsStreamWas4.SS4WAS_GetDeviceNumOutputs(CShort(WasDevice))
                    If NumChannels > 1 Then
                        foundDigitals = True
                        ' A count already set by the caller or a profile is kept. Only a count of
                        ' 0 or below is taken from the device's outputs, passed through ToRange
                        ' with the player limits.
                        If NumberPlayers <= 0 Then
                            NumberPlayers = ToRange(PsStreamWas4.SS4WAS_GetDeviceNumOutputs(WasDevice), _MinPlayers, _MaxPlayers)
                        End If
                        ' Channels are assigned from highest to lowest. For example, with 4
                        ' players on device 2 with 4 outputs, player 1 gets 1203, player 2 gets
                        ' 1202, player 3 gets 1201 and player 4 gets 1200.
                        For whichChannel As Integer = Math.Min(_NumberPlayers, NumChannels) - 1 To 0 Step -1
                            PlayerIndex += 1
                            _Players.Item(PlayerIndex).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + WasDevice * 100 + whichChannel)
                        Next
                        ' Only one multi-output device is used in this pass.
                        Exit For
                    End If
                End If
            Next

            ' Second pass, used when no multi-output device was found: players are spread across
            ' all playback devices and their channels in order.
            If foundDigitals = False Then
                'Some syntetic soundcards will have Dolby Digital in the name, but have 8 channels
                If NumberPlayers <= 0 Then
                    ' With no count set, the number of playback devices becomes the starting
                    ' player count before the player limits are applied.
                    NumberPlayers = ToRange(PsStreamWas4.SS4WAS_GetPlaybackDeviceCount, _MinPlayers, _MaxPlayers)
                Else
                    NumberPlayers = ToRange(NumberPlayers, _MinPlayers, _MaxPlayers)
                End If
                If NumberPlayers > 0 Then
                    ' When the limit allows it, this path asks for at least 4 players, even if
                    ' fewer devices exist.
                    If _MaxPlayers >= 4 Then
                        NumberPlayers = ToRange(NumberPlayers, 4, _MaxPlayers)
                    End If
                    ' Devices are taken in index order and each device's channels from highest to
                    ' lowest, until PlayerIndex reaches NumberPlayers.
                    For WasDevice As Integer = 0 To PsStreamWas4.SS4WAS_GetPlaybackDeviceCount - 1
                        For whichChannel As Integer = PsStreamWas4.SS4WAS_GetDeviceNumOutputs(CShort(WasDevice)) - 1 To 0 Step -1
                            PlayerIndex += 1
                            _Players.Item(PlayerIndex).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + WasDevice * 100 + whichChannel)
                            ' The inner exit stops the channel loop, and the matching check after
                            ' it stops the device loop.
                            If PlayerIndex >= NumberPlayers Then Exit For
                        Next
                        If PlayerIndex >= NumberPlayers Then Exit For
                    Next
                End If
            End If

            'With the newer drivers that split the WaveOut's into several devices some, like Edirols don't set up the wavein device correctly
            'This is the case with EchoAudio soundcards with more than 1 'card'. They have many appears as if they have a Wavein port for every card, which gives Windows 10 and issues

            'This time we will Not automatically select the soundcard as it sometimes results in no signal being recorded
            If PlayerIndex < _NumberPlayers Then
                'We did not find enough players for the currently selected number of players
                If PlayerIndex = 0 Then
                    ' When nothing was assigned, player 1 keeps its existing device and becomes
                    ' the source copied to the others.
                    PlayerIndex = 1
                End If
                ' Each player not yet assigned copies the type and device id of the last assigned
                ' player. For example, with 4 players and 2 assigned, players 3 and 4 get player
                ' 2's device.
                For ExtraPlayers As Integer = PlayerIndex + 1 To _NumberPlayers
                    _Players.Item(ExtraPlayers).SetDevice(_Players.Item(PlayerIndex).Type, _Players.Item(PlayerIndex).DeviceId)
                Next
                ' Every player now counts as assigned.
                PlayerIndex = _NumberPlayers
            End If
        End If

        ' A card handler may have set a count above the limit. Going through the property also
        ' removes the extra dictionary entries.
        If _NumberPlayers > _MaxPlayers Then
            NumberPlayers = _MaxPlayers
        End If

        If _NumberPlayers > 0 Then
            Dim highestDeviceId As Integer = -1
            ' Takes the DeviceId of the highest-numbered player that has a positive id. For
            ' example, if players 1 to 3 hold 1200, 1201 and 0, the result is 1201.
            highestDeviceId = (From p In _Players Where p.Value.DeviceId > 0).OrderBy(Function(p) p.Key).Select(Function(p) p.Value.DeviceId).LastOrDefault
            If highestDeviceId > 0 Then
                ' Any player whose DeviceId is exactly 0 is given that id, so no player is left on
                ' 0 while another has a positive device.
                For Each player As PlayerSettings In (From p In _Players Where p.Value.DeviceId = 0).Select(Function(p) p.Value)
                    player.DeviceId = highestDeviceId
                Next
            End If

            With _MediaDevices
                ' The edit and segment-edit playback devices both follow the highest-numbered
                ' player's device. CShort is enough because the encoded ids stop at 9999.
                If _Players.Item(_NumberPlayers).DeviceId >= 1000 Then
                    .SegEditPlaybackAudio = CShort(_Players.Item(_NumberPlayers).DeviceId)
                    .EditAudio = CShort(_Players.Item(_NumberPlayers).DeviceId)
                Else
                    .EditAudio = CShort(_Players.Item(_NumberPlayers).DeviceId)
                    .SegEditPlaybackAudio = CShort(_Players.Item(_NumberPlayers).DeviceId)
                End If

                ' With no recognised card, the record devices are reset to 0 when
                ' GetNumberSuitableWaveInDevices returns non-zero for the current RecordAudio.
                If SoundDevice = KnownSoundDevicesEnum.Unknown Then
                    If MultimediaApi.GetNumberSuitableWaveInDevices(AudioFormat.SamplerateEnum.FQ_44_KHZ, AudioFormat.ChannelsEnum.Mono, .RecordAudio) <> 0 Then
                        .RecordAudio = 0
                        .SegEditRecordAudio = 0
                    End If
                Else
                    ' For a recognised card, only an unset segment-edit record device is filled,
                    ' by copying the record device that the card handler chose.
                    If .SegEditRecordAudio = 0 Then .SegEditRecordAudio = .RecordAudio
                End If
            End With
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the index of the first wave-in device whose name matches firstString and, if given,
    ''' secondString. It uses Like patterns when useLike is True and case-insensitive substring
    ''' tests otherwise. Both tests must pass for a device to match.
    ''' </summary>
    Private Function FindMatchingWaveInDevice(ByRef firstString As String, Optional ByRef secondString As String = "", Optional ByRef useLike As Boolean = False) As Short
        Dim WaveInCount As Short = MultimediaApi.waveInGetNumDevs
        For whichDevice As Short = 0 To WaveInCount - 1
            Dim DeviceName As String = MultimediaApi.GetWaveInDeviceName(whichDevice)
            ' In Like mode the strings are patterns, so callers include wildcards such as "*(USB
            ' AUDIO  CODEC*".
            If useLike = True Then
                If DeviceName Like firstString Then
                    If secondString = "" Or DeviceName Like secondString Then Return whichDevice
                End If
            Else
                ' InStr with CompareMethod.Text ignores case, so "octa-capture" also matches
                ' "OCTA-CAPTURE".
                If InStr(1, DeviceName, firstString, CompareMethod.Text) > 0 Then
                    If secondString = "" Or InStr(1, DeviceName, secondString, CompareMethod.Text) > 0 Then Return whichDevice
                End If
            End If
        Next whichDevice
        ' No match gives 0, which is also a valid device index. ASUseVirtualAudioCable checks
        ' device 0's name itself to tell the two cases apart.
        Return 0
    End Function

    ''' <summary>
    ''' Counts playback devices whose names contain firstString and secondString but not
    ''' excludeString, all ignoring case. An empty argument skips that test, so calling it with no
    ''' arguments counts every device.
    ''' </summary>
    Private Function GetMatchingWaveOutDeviceCount(Optional ByRef firstString As String = "", Optional ByRef secondString As String = "", Optional ByRef excludeString As String = "") As Short
        Dim NumDevices As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount()
        Dim MatchingDevices As Short = 0
        For Index As Integer = 0 To NumDevices - 1
            Dim CurrentDeviceName As String = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)
            ' Each filter is passed when its argument is empty or when the name contains it.
            If firstString = "" Or CurrentDeviceName.IndexOf(firstString, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                If secondString = "" Or CurrentDeviceName.IndexOf(secondString, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    If excludeString = "" Or CurrentDeviceName.IndexOf(excludeString, StringComparison.InvariantCultureIgnoreCase) < 0 Then
                        MatchingDevices += 1
                    End If
                End If
            End If
        Next
        Return MatchingDevices
    End Function

    ''' <summary>
    ''' Sets up a card whose wave-out devices carry a manufacturer id of &amp;HD4. Player numbers
    ''' come from the product id, not the name, and the players get direct wave-out indices instead
    ''' of the encoded 1000-range ids. It always returns Lynx.
    ''' </summary>
    Private Function ASUseLynx(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum

        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown

        Dim waveCount As Short = MultimediaApi.waveOutGetNumDevs()
        ' Only when asked does the player count become the number of matching wave-out devices
        ' whose names lack "Digital Audio Interface".
        If setNumberPlayers = True Then
            Dim SuitableDevices As Short = 0
            For Index As Integer = 0 To waveCount - 1
                Dim waveOutCaps As New MultimediaApi.WAVEOUTCAPS
                MultimediaApi.waveOutGetDevCaps(Index, waveOutCaps, Marshal.SizeOf(waveOutCaps))
                If waveOutCaps.wMid = &HD4 AndAlso waveOutCaps.szPname.IndexOf("Digital Audio Interface", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                    SuitableDevices += 1
                End If
            Next
            NumberPlayers = SuitableDevices
        End If

        ' Applies ToRange with 0 and _MaxPlayers to the player count before players are assigned.
        NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)
        Dim devicesFound As Short = 0
        Dim playerNumber As Short
        Dim whichDevice As Short = 0
        ' The search stops once as many matching devices as players have been seen, or when the
        ' wave-out devices run out.
        Do While devicesFound < NumberPlayers And whichDevice <= waveCount - 1
            Dim waveOutCaps As New MultimediaApi.WAVEOUTCAPS
            MultimediaApi.waveOutGetDevCaps(whichDevice, waveOutCaps, Marshal.SizeOf(waveOutCaps))
            If waveOutCaps.wMid = &HD4 AndAlso waveOutCaps.szPname.IndexOf("Digital Audio Interface", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                devicesFound += 1
                ' Bits 8 to 11 of the product id plus 1 give the player. For example, wPid &H0203
                ' gives &H200 / 256 = 2, which is player 3.
                playerNumber = CShort(((waveOutCaps.wPid And &HF00S) / 256) + 1)
                ' A matching device whose player number falls outside 1 to NumberPlayers still
                ' counts toward devicesFound but is not assigned.
                If playerNumber > 0 And playerNumber <= NumberPlayers Then
                    _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, whichDevice)
                End If
            End If
            whichDevice = whichDevice + 1S
        Loop

        'Find the recording device
        Dim WaveCount2 As Short = MultimediaApi.waveInGetNumDevs
        For WavedeviceIn As Short = 0 To WaveCount2
            Dim waveInCaps As New MultimediaApi.WAVEINCAPS
            MultimediaApi.waveInGetDevCaps(WavedeviceIn, waveInCaps, Marshal.SizeOf(waveInCaps))
            ' The record device is the first wave-in device with the same manufacturer id whose
            ' product-id bits 8 to 11 are zero.
            If waveInCaps.wMid = &HD4 And (waveInCaps.wPid And &HF00S) / 256 = 0 Then
                _MediaDevices.RecordAudio = CShort(WavedeviceIn)
                Exit For
            End If
        Next

        SoundDevice = KnownSoundDevicesEnum.Lynx
        Return SoundDevice
    End Function

    ''' <summary>
    ''' Sets up players on playback devices whose names contain "USB AUDIO  CODEC", with two spaces.
    ''' Each numbered device gives one player on channel 0 of that device. It always returns
    ''' DRAirLite.
    ''' </summary>
    Private Function ASUseDRAirLite(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount
        If setNumberPlayers = True Then
            Dim NumDevices As Short = GetMatchingWaveOutDeviceCount("USB AUDIO  CODEC")
            Select Case NumDevices
                ' Counts of 3 or 4 are kept and larger counts are cut to 4. Counts below 3 fall
                ' through unchanged.
                Case 3, 4 : Exit Select
                Case Is > 4 : NumDevices = 4
            End Select
            NumberPlayers = NumDevices
        End If

        NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)
        For Index As Integer = 0 To WaveCount - 1
            Dim deviceName As String = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)
            Dim channel As Short = 0
            ' IndexOf must be above 0, so a name that starts with the substring is skipped.
            If deviceName.IndexOf("USB AUDIO  CODEC", StringComparison.CurrentCultureIgnoreCase) > 0 Then
                If deviceName Like "Speakers (*- USB AUDIO  CODEC*" Then
                    ' For names such as "Speakers (2- USB AUDIO  CODEC)", ParseLine reads from
                    ' character 11 (after "Speakers (") up to the dash, so the number before the
                    ' dash becomes the channel.
                    channel = CShort(Val(ParseLine(deviceName, 11, "-", 0, True, True)))
                ElseIf deviceName Like "*(USB AUDIO  CODEC)*" Then
                    ' The unnumbered form of the name is treated as channel 1.
                    channel = 1
                End If

                ' Channel numbers outside 1 to NumberPlayers are ignored, and so is a channel of 0
                ' when the name fits neither pattern.
                If channel > 0 And channel <= NumberPlayers Then
                    _Players.Item(channel).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)

                End If
            End If
        Next

        'Find the recording devices
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice("*(2- USB AUDIO  CODEC*", "", True)
        ' The segment-edit recorder uses the first wave-in device with the unnumbered name, while
        ' the main recorder looks for the "2-" form.
        _MediaDevices.SegEditRecordAudio = FindMatchingWaveInDevice("*(USB AUDIO  CODEC*", "", True)

        Return KnownSoundDevicesEnum.DRAirLite
    End Function

    ''' <summary>
    ''' Players come from the numbers in playback device names containing "axia". Players above the
    ''' highest number found share that player's device. It always returns Axia.
    ''' </summary>
    Private Function ASUseAxia(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown
        'We are using a soundcard from Axia. This has a large number of digital ports and some weird ones

        'Determine the number of suitable devices (which start with Axia)
        Dim waveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount

        If setNumberPlayers = True Then
            Dim SuitableDevices As Short = GetMatchingWaveOutDeviceCount("axia")
            ' At most 8 matching devices count toward the player number.
            If SuitableDevices > 8 Then SuitableDevices = 8
            NumberPlayers = SuitableDevices
        End If

        NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)

        Dim maxInputChannel As Integer = 0
        For deviceNumber As Integer = 0 To waveCount - 1
            Dim deviceName As String = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(deviceNumber), 1)
            Dim playerNumber As Short = 0
            ' The name must contain "axia" after its first character, because IndexOf at position
            ' 0 fails the "> 0" test.
            If deviceName.IndexOf("axia", StringComparison.CurrentCultureIgnoreCase) > 0 Then
                If deviceName Like "Livewire Out *" Then
                    ' "Livewire Out " is 13 characters, so parsing from character 14 reads the
                    ' output number, for example 3 from "Livewire Out 03".
                    playerNumber = CShort(Val(ParseLine(deviceName, 14, " ", 0, True, True)))
                Else
                    ' Other matching names are read by Val from character 10 onward. A name with
                    ' no number there gives 0 and is ignored.
                    playerNumber = CShort(Val(Mid(deviceName, 10)))
                End If

                If playerNumber > 0 And playerNumber <= NumberPlayers Then
                    ' Keeps the highest player number assigned so far, which becomes the source
                    ' for the fill-up below.
                    If playerNumber > maxInputChannel Then maxInputChannel = playerNumber
                    _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + deviceNumber * 100)
                End If
            End If
        Next

        If maxInputChannel > 0 Then
            ' For example, with 6 players and outputs found only for players 1 to 4, players 5 and
            ' 6 get player 4's device.
            For PlayerNumber = maxInputChannel + 1 To NumberPlayers
                _Players.Item(PlayerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, _Players.Item(maxInputChannel).DeviceId)
            Next
        End If

        'Find the recording device
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice("Livewire in 01*(Axia*", "", True)

        SoundDevice = KnownSoundDevicesEnum.Axia

        Return SoundDevice
    End Function

    ''' <summary>
    ''' Players come from "DVS Transmit n-m" output names, one player per channel pair. Players
    ''' above the highest found share that player's device. It always returns Dante.
    ''' </summary>
    Private Function ASUseDante(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum

        'Determine the number of suitable devices (which contain Dante)
        Dim waveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount

        If setNumberPlayers = True Then
            Dim SuitableDevices As Short = GetMatchingWaveOutDeviceCount("Dante")
            If SuitableDevices > 8 Then SuitableDevices = 8
            NumberPlayers = SuitableDevices
        End If

        NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)

        Dim maxInputChannel As Integer = 0
        For deviceNumber As Integer = 0 To waveCount - 1
            Dim deviceName As String = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(deviceNumber), 1)
            Dim playerNumber As Short = 0
            ' Names that contain the substring only at position 0 are skipped, as the test needs
            ' an index above 0.
            If deviceName.IndexOf("Dante", StringComparison.CurrentCultureIgnoreCase) > 0 Then
                If deviceName Like "DVS Transmit *" Then
                    ' Parsing from character 13 reads the first channel of the pair. Val ignores
                    ' the leading space.
                    playerNumber = CShort(Val(ParseLine(deviceName, 13, "-", 0, True, True)))
                    ' Channel pairs map to players as 1-2 to player 1 (1 \ 2 + 1), 3-4 to player 2
                    ' and 5-6 to player 3.
                    playerNumber = CShort(playerNumber \ 2 + 1)
                End If

                ' Matching names that are not "DVS Transmit" outputs keep player 0 and are skipped
                ' here.
                If playerNumber > 0 And playerNumber <= NumberPlayers Then
                    If playerNumber > maxInputChannel Then maxInputChannel = playerNumber
                    _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + deviceNumber * 100)
                End If
            End If
        Next

        If maxInputChannel > 0 Then
            For PlayerNumber = maxInputChannel + 1 To NumberPlayers
                _Players.Item(PlayerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, _Players.Item(maxInputChannel).DeviceId)
            Next
        End If

        'Find the recording device
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice("DVS Receive  1-2*", "", True)
        Return KnownSoundDevicesEnum.Dante
    End Function

#Region "Public Functions"
    ''' <summary>
    ''' Points every player at one virtual cable output and picks a record line. It always returns
    ''' VirtualAudioCable.
    ''' </summary>
    Private Function ASUseVirtualAudioCable(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount
        If setNumberPlayers = True Then
            Dim NumDevices As Short = GetMatchingWaveOutDeviceCount("(Virtual Audio Cable)")
            ' When there are more than 4 matching outputs, the count becomes 4 after ToRange with
            ' the player limits. Smaller counts are used as they are.
            If NumDevices > 4 Then
                NumDevices = ToRange(4, MinPlayers, MaxPlayers)
            End If
            NumberPlayers = NumDevices
        End If

        NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)
        'Assign all output players to the first Virtual Cable found
        Dim PrimaryFound As Boolean = False
        For Index As Integer = 0 To WaveCount - 1
            If PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1).Equals("Line 1 (Virtual Audio Cable)", StringComparison.InvariantCultureIgnoreCase) Then
                '-- Primary VAC found - assign all players to this
                For PlayerNumber As Integer = 1 To NumberPlayers
                    _Players.Item(PlayerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                Next
                PrimaryFound = True
                Exit For
            End If
        Next
        'Otherwise assign all output players to any Virtual Cable found
        If PrimaryFound = False Then
            ' Without that exact name, every matching device in turn is given to all players, so
            ' the last match in index order wins.
            For Index As Integer = 0 To WaveCount - 1
                If PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1).IndexOf("(Virtual Audio Cable)", StringComparison.CurrentCultureIgnoreCase) > 0 Then
                    For PlayerNumber As Integer = 1 To NumberPlayers
                        _Players.Item(PlayerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                    Next
                End If
            Next
        End If

        'Find the recording device
        'Will default to 'Line 2' if possible, otherwise 'Line 1'
        Dim recordAudio As Short = FindMatchingWaveInDevice("Line 2*", "", True)
        If recordAudio > 0 OrElse (MultimediaApi.waveInGetNumDevs > 0 AndAlso MultimediaApi.GetWaveInDeviceName(0) Like "Line 2*") Then
            _MediaDevices.RecordAudio = recordAudio
        Else
            _MediaDevices.RecordAudio = FindMatchingWaveInDevice("Line 1*", "", True)
        End If

        Return KnownSoundDevicesEnum.VirtualAudioCable
    End Function


    ''' <summary>
    ''' Maps channel-pair playback devices to players and records from the wave-in device named for
    ''' channels 5-6. It always returns OctaCapture.
    ''' </summary>
    Private Function ASUseOctaCapture(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount
        If setNumberPlayers = True Then
            ' The card always asks for 4 players, passed through ToRange with 0 and _MaxPlayers.
            ' When setNumberPlayers is False, the current count is used unchanged.
            NumberPlayers = 4
            NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)
        End If

        Dim PlayerNumber As Short
        For Index As Integer = 0 To WaveCount - 1
            Dim NamePnameIn As String = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)
            PlayerNumber = 0
            If InStr(1, NamePnameIn, "Octa-Capture", CompareMethod.Text) > 0 Then
                '-- It is an Octa-Capture - assign the players
                'Will be channels 1-2, 3-4, 5-6 or 7-8
                PlayerNumber = CShort(Val(ParseLine(NamePnameIn, 1, "-", 0, True, True)))
                ' First channels 1, 3, 5 and 7 become players 1, 2, 3 and 4 through n \ 2 + 1.
                PlayerNumber = (PlayerNumber \ 2) + 1
                If PlayerNumber > 0 And PlayerNumber <= NumberPlayers Then
                    _Players.Item(PlayerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + (Index * 100))
                End If
            End If
        Next Index
        ' The record device must contain both "OCTA-CAPTURE" and "5-6", ignoring case.
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice("OCTA-CAPTURE", "5-6", False)
        SoundDevice = KnownSoundDevicesEnum.OctaCapture
        Return SoundDevice
    End Function

    ''' <summary>
    ''' The first playback device containing "Duo-Capture" takes every player up to 4, and the first
    ''' matching wave-in device becomes the recorder. It always returns DuoCapture.
    ''' </summary>
    Private Function ASUseDuoCapture(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount
        If setNumberPlayers = True Then
            NumberPlayers = 4
            NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)
        End If

        Dim PlayerNumber As Short
        For Index As Integer = 0 To WaveCount - 1
            Dim NamePnameIn As String = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)
            PlayerNumber = 0
            If InStr(1, NamePnameIn, "Duo-Capture", CompareMethod.Text) > 0 Then
                '-- It is a Duo-Capture - assign the players
                For PlayerNumber = 1 To CShort(Math.Min(4, NumberPlayers))
                    _Players.Item(PlayerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + (Index * 100))
                Next
                Exit For
            End If
        Next Index
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice("DUO-CAPTURE", "", False)
        SoundDevice = KnownSoundDevicesEnum.DuoCapture
        Return SoundDevice
    End Function

    ''' <summary>
    ''' Maps the wave-out ports of a UA-101 to players. The card's channel-pair number sets the
    ''' player where the name holds one, and otherwise the order in which ports are found. It always
    ''' returns Edirol101.
    ''' </summary>
    Private Function ASUseEdirol101(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount

        If setNumberPlayers = True Then
            NumberPlayers = 4
            NumberPlayers = ToRange(NumberPlayers, 0, _MaxPlayers)
        End If

        Dim playerNumber As Short
        Dim foundCount As Short = 0
        For Index As Integer = 0 To WaveCount - 1
            Dim NamePnameIn As String = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)

            playerNumber = 0
            If InStr(1, NamePnameIn, "Edirol", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "UA-101", CompareMethod.Text) > 0 Then
                ' Names that start with "Edirol", or with one character and then ":Edirol", are
                ' skipped, so only the port names are mapped.
                If (InStr(1, NamePnameIn, "Edirol", CompareMethod.Text) <> 1 And InStr(1, NamePnameIn, ":Edirol", CompareMethod.Text) <> 2) Then
                    If InStr(1, NamePnameIn, "UA-101", CompareMethod.Text) > 0 Then
                        playerNumber = 0
                        ' The bracketed forms are compared with CompareMethod.Binary, so the case
                        ' must match exactly.
                        If InStr(1, NamePnameIn, "(UA-101)", CompareMethod.Binary) > 0 Then
                            foundCount = foundCount + 1S
                            ' Reads the first channel number before the dash from the start of the
                            ' name and maps the pair to a player with n \ 2 + 1. For example, a
                            ' name starting "3-4" gives player 2.
                            playerNumber = CShort(Val(ParseLine(NamePnameIn, 1, "-", 0, True, True)))
                            playerNumber = CShort(playerNumber \ 2 + 1)
                        ElseIf InStr(1, NamePnameIn, "(EDIROL UA-101)", CompareMethod.Binary) > 0 Then
                            foundCount = foundCount + 1S
                            playerNumber = CShort(Val(ParseLine(NamePnameIn, 1, "-", 0, True, True)))
                            playerNumber = CShort(playerNumber \ 2 + 1)
                        ElseIf Left(NamePnameIn, 9) = "1:UA-101 " Then
                            foundCount = foundCount + 1S
                            playerNumber = CShort(Val(ParseLine(NamePnameIn, 10, "-", 0, True, True)))
                            playerNumber = CShort(playerNumber \ 2 + 1)
                        ElseIf Left(NamePnameIn, 7) = "UA-101 " Then
                            foundCount = foundCount + 1S
                            playerNumber = CShort(Val(ParseLine(NamePnameIn, 8, "-", 0, True, True)))
                            playerNumber = CShort(playerNumber \ 2 + 1)
                        Else
                            foundCount = foundCount + 1S
                            playerNumber = foundCount
                        End If

                        If playerNumber > 0 And playerNumber <= NumberPlayers Then
                            _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                        End If
                    End If
                End If
            End If
        Next Index
        ' The record device must contain both "UA-101" and "3-4".
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice("UA-101", "3-4", False)
        SoundDevice = KnownSoundDevicesEnum.Edirol101
        Return SoundDevice
    End Function

    ''' <summary>
    ''' Recognises one of several card names, sets the player count for the variant found, then maps
    ''' "Analog Out n-m" and similar ports to players. The function returns Unknown only if the
    ''' first pass finds none of its names.
    ''' </summary>
    Private Function ASUseEcho(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown 'found a soundcard, and this is the type used
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount

        Dim NamePnameIn As String
        For Index As Integer = 0 To WaveCount - 1
            NamePnameIn = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)

            ' "Gina3G" is tested first because "Gina" would also match it. It selects the
            ' three-player variant.
            If InStr(1, NamePnameIn, "Gina3G", CompareMethod.Text) <> 0 Then
                SoundDevice = KnownSoundDevicesEnum.EchoAudio3Channel
                If setNumberPlayers = True Then
                    NumberPlayers = Math.Min(_MaxPlayers, 3)
                End If
                Exit For
            ElseIf InStr(1, NamePnameIn, "Layla", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Gina", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Mia", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Echo3G", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Darla", CompareMethod.Text) > 0 Then
                SoundDevice = KnownSoundDevicesEnum.EchoAudio4Channel
                If setNumberPlayers = True Then
                    NumberPlayers = Math.Min(_MaxPlayers, 4)
                End If
                Exit For
            End If
        Next

        If SoundDevice Then
            Dim playerNumber As Short
            Dim foundCount As Integer = 0
            For Index = 0 To WaveCount - 1
                NamePnameIn = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)
                playerNumber = 0

                ' "Analog Out " is 11 characters, so parsing from character 12 reads the first
                ' channel of the pair. For example, "Analog Out 5-6 (ECHO3G)" gives 5, which is
                ' player 3.
                If NamePnameIn Like "Analog Out * (ECHO3G)" Or NamePnameIn Like "Analog Out * (AUDIOFIRE*)" Then
                    playerNumber = CShort(Val(ParseLine(NamePnameIn, 12, "-", 0, True, True)))

                    ' Analog Out 1-2 (EchoGina3G)
                    ' Analog Out 3-4 (EchoGina3G)
                    ' Analog Out 5-6 (EchoGina3G)
                    ' Analog Out 7-8 (EchoGina3G)
                    If playerNumber > 0 And playerNumber < 9 Then
                        foundCount = foundCount + 1
                        playerNumber = CShort(playerNumber \ 2 + 1)
                        If playerNumber > 0 And playerNumber <= NumberPlayers Then
                            _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                        End If
                    End If

                ElseIf InStr(1, NamePnameIn, "Layla", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Gina", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Mia", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Echo3G", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Darla", CompareMethod.Text) > 0 Then
                    If InStr(1, NamePnameIn, "Analog", CompareMethod.Text) > 0 Then
                        ' This branch parses from character 13, one position later than the
                        ' pattern branch above.
                        playerNumber = CShort(Val(ParseLine(NamePnameIn, 13, "-", 0, True, True)))
                        If playerNumber > 0 And playerNumber < 9 Then
                            foundCount = foundCount + 1
                            playerNumber = CShort(playerNumber \ 2 + 1)
                            If playerNumber > 0 And playerNumber <= NumberPlayers Then
                                _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                            End If
                        End If
                    ElseIf InStr(1, NamePnameIn, "Virtual", CompareMethod.Text) > 0 Then
                        ' Virtual outputs are parsed from character 12 and mapped to pairs in the
                        ' same way.
                        playerNumber = CShort(Val(ParseLine(NamePnameIn, 12, "-", 0, True, True)))
                        If playerNumber > 0 And playerNumber < 9 Then
                            foundCount = foundCount + 1
                            playerNumber = CShort(playerNumber \ 2 + 1)
                            If playerNumber > 0 And playerNumber <= NumberPlayers Then
                                _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                            End If

                        End If
                    Else
                        '-- must be virtual device  (v1.2.7)
                        foundCount = foundCount + 1
                        ' A matching name with neither "Analog" nor "Virtual" takes the next
                        ' player in the order found.
                        If foundCount <= NumberPlayers Then _Players.Item(foundCount).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                    End If
                End If

            Next

            'Find the recording device
            Dim waveCount2 As Short = MultimediaApi.waveInGetNumDevs() - 1S
            ' The first wave-in device that matches either the "Analog in 1-2" pattern or a family
            ' name together with "Analog" or "Virtual" becomes the recorder.
            For WavedeviceIn = 0 To waveCount2
                NamePnameIn = MultimediaApi.GetWaveInDeviceName(WavedeviceIn)
                If NamePnameIn Like "Analog in 1-2 (AudioFire*" Then
                    _MediaDevices.RecordAudio = WavedeviceIn
                    Exit For
                ElseIf InStr(1, NamePnameIn, "Layla", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Gina", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Mia", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Echo3G", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Darla", CompareMethod.Text) > 0 Then
                    If InStr(1, NamePnameIn, "Analog", CompareMethod.Text) > 0 Or InStr(1, NamePnameIn, "Virtual", CompareMethod.Text) > 0 Then '-- If virtual device add  (v1.2.7)
                        _MediaDevices.RecordAudio = WavedeviceIn
                        Exit For
                    End If
                End If
            Next
        End If

        Return SoundDevice
    End Function

    ''' <summary>
    ''' Uses the first playback device whose name contains "Output (M-Audio Fast Track". Its outputs
    ''' are spread over the players, highest channel first. It always returns FastTrack, even when
    ''' no such device exists.
    ''' </summary>
    Private Function ASUseFastTrack(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown 'found a soundcard, and this is the type used

        Dim findDeviceName As String
        Dim playerNumber As Integer
        For WavedeviceOut As Integer = 0 To PsStreamWas4.SS4WAS_GetPlaybackDeviceCount - 1
            findDeviceName = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(WavedeviceOut), 1)

            playerNumber = 0

            If InStr(1, findDeviceName, "Output (M-Audio Fast Track", CompareMethod.Text) > 0 Then
                Dim NumChannels As Integer = PsStreamWas4.SS4WAS_GetDeviceNumOutputs(CShort(WavedeviceOut))
                If setNumberPlayers = True Then
                    ' Here the player count is the device's output count, passed through ToRange
                    ' with 0 and _MaxPlayers.
                    NumberPlayers = ToRange(NumChannels, 0, _MaxPlayers)
                End If

                ' Player p gets channel NumChannels - p. For example, with 4 outputs, player 1
                ' gets channel 3 and player 4 gets channel 0.
                For playerNumber = 1 To NumberPlayers
                    If playerNumber <= NumChannels Then
                        _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + WavedeviceOut * 100 + (NumChannels - playerNumber))
                    Else
                        ' Players beyond the channel count all share channel 0.
                        _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + WavedeviceOut * 100 + 0)
                    End If
                Next playerNumber

                Exit For
            End If
        Next WavedeviceOut

        ' The recorder is the first wave-in device whose name contains "Input (M-Audio Fast
        ' Track".
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice("Input (M-Audio Fast Track", "", False)
        SoundDevice = KnownSoundDevicesEnum.FastTrack
        Return SoundDevice
    End Function

    ''' <summary>
    ''' Tells apart three variants from the first "Delta" device name, sets the player count for it,
    ''' then maps "Line n/m" ports to players and picks a record pair for the variant.
    ''' </summary>
    Private Function ASUseDelta(ByRef SetNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown 'found a soundcard, and this is the type used
        Dim WaveCount As Short = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount

        Dim findDeviceName As String
        For WavedeviceOut As Integer = 0 To WaveCount - 1
            findDeviceName = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(WavedeviceOut), 1)
            If InStr(1, findDeviceName, "Delta", CompareMethod.Text) > 0 Then
                ' "44" is tested before "1010LT", and any other Delta name counts as the 1010
                ' variant.
                If InStr(1, findDeviceName, "44", CompareMethod.Text) > 0 Then
                    SoundDevice = KnownSoundDevicesEnum.Delta44
                    If SetNumberPlayers = True Then
                        NumberPlayers = Math.Min(_MaxPlayers, 2)
                    End If
                    Exit For
                ElseIf InStr(1, findDeviceName, "1010LT", CompareMethod.Text) > 0 Then
                    SoundDevice = KnownSoundDevicesEnum.Delta1010Lt
                    If SetNumberPlayers = True Then
                        NumberPlayers = Math.Min(_MaxPlayers, 4)
                    End If
                    Exit For
                Else
                    SoundDevice = KnownSoundDevicesEnum.Delta1010
                    If SetNumberPlayers = True Then
                        NumberPlayers = Math.Min(_MaxPlayers, 4)
                    End If
                    Exit For
                End If
            End If
        Next WavedeviceOut
        If SoundDevice Then
            'If Delta then set this
            Dim playerNumber As Short
            Dim foundCount As Integer = 0
            For Index = 0 To WaveCount - 1
                findDeviceName = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)
                playerNumber = 0

                If InStr(1, findDeviceName, "Delta", CompareMethod.Text) > 0 Then
                    If findDeviceName Like "Line * (M-Audio*" Then
                        playerNumber = CShort(Val(ParseLine(findDeviceName, 5, "/", 0, True, True)))

                        ' WaveOut Channel number is incremented by 1 therefore this is used to match the deviceName playerNumber with that of the WaveOut Channel number.
                        'Check that players number is within range 1 ... 8 (Or 16)

                        If playerNumber > 0 And playerNumber < 9 Then
                            foundCount = foundCount + 1
                            playerNumber = CShort(playerNumber \ 2 + 1)
                            If playerNumber > 0 And playerNumber <= NumberPlayers Then
                                _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                            End If
                        End If
                    ElseIf InStr(1, findDeviceName, "Multi", CompareMethod.Text) = 0 And InStr(1, findDeviceName, "S/PDIF", CompareMethod.Text) = 0 Then
                        foundCount = foundCount + 1
                        If foundCount <= NumberPlayers Then _Players.Item(foundCount).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                    End If
                End If
            Next Index
            'Find the recording device
            Dim WaveCount1 As String
            ' The variant decides which input pair is used as the record device: "3/4" for
            ' Delta1010Lt and "1/2" for the others.
            If SoundDevice = KnownSoundDevicesEnum.Delta1010Lt Then
                WaveCount1 = "3/4"
            Else
                WaveCount1 = "1/2"
            End If
            For WavedeviceIn = 0 To MultimediaApi.waveInGetNumDevs() - 1S
                findDeviceName = MultimediaApi.GetWaveInDeviceName(WavedeviceIn)

                If InStr(1, findDeviceName, "Delta", CompareMethod.Text) > 0 Then
                    If InStr(1, findDeviceName, WaveCount1, CompareMethod.Text) > 0 Then
                        _MediaDevices.RecordAudio = WavedeviceIn
                        Exit For
                    End If
                End If
            Next
        End If
        Return SoundDevice
    End Function

    ''' <summary>
    ''' Maps playback devices whose names contain "- ASI" to players, using the number after the
    ''' first "/" in the name. WDM-named devices are preferred. It always returns Asi.
    ''' </summary>
    Private Function ASUseASI(ByRef setNumberPlayers As Boolean) As KnownSoundDevicesEnum
        Dim SoundDevice As KnownSoundDevicesEnum = KnownSoundDevicesEnum.Unknown 'found a soundcard, and this is the type used

        Dim WaveCount As Integer = PsStreamWas4.SS4WAS_GetPlaybackDeviceCount
        Dim IsWdm As Boolean
        'Determine the number of suitable devices (which start with ASI)
        If setNumberPlayers = True Then
            Dim SuitableDevices As Integer = GetMatchingWaveOutDeviceCount("- ASI", "WDM")
            ' A non-zero count of WDM-named devices counts as True, so those are preferred and the
            ' plain "wave" names are ignored. Without them, every "- ASI" device is counted.
            If SuitableDevices Then
                IsWdm = True
            Else
                IsWdm = False
                SuitableDevices = GetMatchingWaveOutDeviceCount("- ASI")
            End If
            If SuitableDevices > 8 Then SuitableDevices = 8
            NumberPlayers = ToRange(SuitableDevices, 0, _MaxPlayers)
        End If

        Dim findDeviceName As String
        For Index As Integer = 0 To WaveCount - 1
            findDeviceName = PsStreamWas4.GetPlayerDeviceName(MediaDeviceTypeEnum.SteroTool, CShort(Index), 1)
            Dim playerNumber As Short = 0
            If InStr(1, findDeviceName, "- ASI", CompareMethod.Text) > 0 Then
                Dim dot As Short
                If InStr(1, findDeviceName, "WDM", CompareMethod.Text) > 0 Then
                    ' The number is read from the two characters after the first "/". For example,
                    ' ".../12" gives player 12, and ".../3 " gives player 3.
                    dot = CInt(InStr(findDeviceName, "/"))
                    playerNumber = CShort(Val(Mid(findDeviceName, dot + 1, 2)))
                ElseIf Not IsWdm And InStr(1, findDeviceName, "wave", CompareMethod.Text) > 0 Then
                    dot = CInt(InStr(findDeviceName, "/"))
                    playerNumber = CShort(Val(Mid(findDeviceName, dot + 1, 2)))
                End If

                ' Numbers outside 1 to NumberPlayers, including a name with no "/" digits, are not
                ' assigned.
                If playerNumber > 0 And playerNumber <= NumberPlayers Then
                    _Players.Item(playerNumber).SetDevice(MediaDeviceTypeEnum.SteroTool, 1000 + Index * 100)
                End If
            End If
        Next

        'Find the recording device
        _MediaDevices.RecordAudio = FindMatchingWaveInDevice(" - ASI", "Wave", False)
        SoundDevice = KnownSoundDevicesEnum.Asi
        Return SoundDevice
    End Function

#End Region

End Class
