Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.SmoothStream5

Partial Public Class MediaEngineSettings

    ''' <summary>
    ''' A profile with no file yet: one player (MinPlayers 1, MaxPlayers the engine's maximum), all
    ''' devices 0, the player orders for every playable item type, standard buffers.
    ''' </summary>
    Private Sub SetupDefaults()
        ' Most values are written to fields, raising no notifications. NumberPlayers is assigned
        ' through its property, last, so it starts from the one-player minimum set here.
        _MinPlayers = 1
        _MaxPlayers = MediaEngCoreShared.MAXIMUM_NUMBER_PLAYERS
        _ManualPlayerAssignment = False
        ' An existing player dictionary is kept, not replaced, so references held to it stay
        ' valid.
        If _Players Is Nothing Then _Players = New ObservableDictionary(Of Integer, PlayerSettings)
        _MediaDevices = New MediaDevicesSettings
        PlayerOrders = New PlayerOrdersSettings
        PlayerOrders.CheckMediaTypesValid()
        SmoothStream = New MyriadSmoothStreamSettings
        _NewMedia = New NewMediaSettings
        NumberPlayers = _MinPlayers
    End Sub

    ''' <summary>
    ''' Reads the profile's settings file, written by SaveProfile, from the profile's Myriad v5
    ''' folder ("&lt;profile&gt;&lt;suffix&gt;.config"). A profile with no file yet gets its devices
    ''' set up automatically and is saved. Returns False when there is no profile name or the file
    ''' cannot be read.
    ''' </summary>
    Public Function LoadProfile(applicationType As LoadProfileAppTypeEnum, loadProfileName As String, settingsFilenameSuffix As String, silentMode As Boolean) As Boolean
        EnterMethod2(DebugMode.Normal, $"profile:{loadProfileName}, suffix:{settingsFilenameSuffix}", "LoadProfile")
        If String.IsNullOrWhiteSpace(loadProfileName) Then
            ExitMethod2(DebugMode.Normal, "no profile name", "LoadProfile")
            Return False
        End If

        Dim profileDirectory As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(loadProfileName)
        Try
            ' A failure to create the folder is only reported. Loading carries on, and the file
            ' check or save below may then fail.
            If Not Directory.Exists(profileDirectory) Then Directory.CreateDirectory(profileDirectory)
        Catch ex As Exception
            ReportError($"trying to create the folder '{profileDirectory}'", ex, silentMode)
        End Try

        ' These are set before the file check, so the SaveProfile call below, which takes no path,
        ' works on this profile's file.
        _ApplicationType = applicationType
        ProfileName = loadProfileName
        ' For example, profile "Studio1" with suffix ".engine" gives "Studio1.engine.config", and
        ' a Nothing suffix gives "Studio1.config".
        _SettingsFilename = Path.Combine(profileDirectory, loadProfileName & If(settingsFilenameSuffix, "") & ".config")

        If Not File.Exists(_SettingsFilename) Then
            AutoSetupDevices(True)
            ' A new profile returns True even when the save fails; the save result only reaches
            ' the log.
            Dim saved As Boolean = SaveProfile()
            ExitMethod2(DebugMode.Normal, $"new profile, saved:{saved}", "LoadProfile")
            Return True
        End If

        Try
            ' Both a missing or malformed file and a failure inside ReadProfileXml land in the
            ' Catch. Values applied before the failure stay applied.
            Dim settingsX As XElement = XElement.Load(_SettingsFilename)
            ReadProfileXml(settingsX)
        Catch ex As Exception
            ReportError($"reading the media engine settings file '{_SettingsFilename}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "read failed", "LoadProfile")
            Return False
        End Try

        ExitMethod2(DebugMode.Normal, "", "LoadProfile")
        Return True
    End Function

    ''' <summary>
    ''' Takes the values SaveProfile writes; an element that is missing keeps the current value.
    ''' </summary>
    Private Sub ReadProfileXml(settingsX As XElement)
        ManualPlayerAssignment = XmlFn.ReadSettingFromXml(Of Boolean)(settingsX, "manualPlayerAssignment", _ManualPlayerAssignment)
        NumberPlayers = XmlFn.ReadSettingFromXml(Of Integer)(settingsX, "numberPlayers", _NumberPlayers)
        For Each playerX In settingsX.Elements("players").Elements("player")
            ' Val yields 0 for a missing or non-numeric index, so such an element is applied to
            ' player 0 if that key exists. For example, index="3" gives 3.
            Dim index As Integer = CInt(Val(playerX.@index))
            ' Elements whose index has no entry in _Players are skipped, so this loop never adds
            ' players.
            If _Players.ContainsKey(index) Then _Players(index).Xml = playerX
        Next

        Dim devicesX = settingsX.Element("mediaDevices")
        If devicesX IsNot Nothing Then
            With _MediaDevices
                .EditAudio = XmlFn.ReadSettingFromXml(Of Short)(devicesX, "editAudio", .EditAudio)
                .RecordAudio = XmlFn.ReadSettingFromXml(Of Short)(devicesX, "recordAudio", .RecordAudio)
                .SegEditPlaybackAudio = XmlFn.ReadSettingFromXml(Of Short)(devicesX, "segEditPlaybackAudio", .SegEditPlaybackAudio)
                .SegEditRecordAudio = XmlFn.ReadSettingFromXml(Of Short)(devicesX, "segEditRecordAudio", .SegEditRecordAudio)
            End With
        End If

        For Each orderX In settingsX.Elements("playerOrders").Elements("playerOrder")
            Dim itemType As PlayerOrderSettings.ItemTypesEnum
            ' TryParse accepts a name or a number, and a missing attribute gives False. A number
            ' that GetByItemType does not recognise may yield Nothing, which the next line skips.
            Dim order As PlayerOrderSettings = If([Enum].TryParse(orderX.@itemType, itemType), PlayerOrders.GetByItemType(itemType), Nothing)
            If order IsNot Nothing Then order.Xml = orderX
        Next

        Dim smoothStreamX = settingsX.Element("smoothStream")
        If smoothStreamX IsNot Nothing Then
            Dim bufferSize As SSBufferSizeEnum
            ' A missing element gives Nothing through ?., TryParse then fails, and the current
            ' value stays.
            If [Enum].TryParse(smoothStreamX.Element("bufferSize")?.Value, bufferSize) Then SmoothStream.BufferSize = bufferSize
            Dim ssDebugMode As SmoothStreamSettings.SmoothStreamDebugMode
            If [Enum].TryParse(smoothStreamX.Element("ssDebugMode")?.Value, ssDebugMode) Then SmoothStream.SSDebugMode = ssDebugMode
        End If

        Dim newMediaX = settingsX.Element("newMedia")
        If newMediaX IsNot Nothing Then
            ' Written through the existing _NewMedia object, each value falling back to the one it
            ' already holds.
            _NewMedia.RecordMediaLocally = XmlFn.ReadSettingFromXml(Of Boolean)(newMediaX, "recordMediaLocally", _NewMedia.RecordMediaLocally)
            _NewMedia.AllowNonGlobalFormat = XmlFn.ReadSettingFromXml(Of Boolean)(newMediaX, "allowNonGlobalFormat", _NewMedia.AllowNonGlobalFormat)
        End If
    End Sub

End Class
