' Holds the settings for one profile of the software, keeping most of them in an XML file in the
' profile's local files directory and a few in the registry. The constructor that takes a software
' type must run before ProfileName is set. The ProfileName setter uses that type to choose both
' the per-profile registry key and the settings filename, which LoadProfile and SaveProfile then
' use. LoadProfile reads each section into the nested settings objects, and falls back to an
' optional legacy registry import when no file can be read. SaveProfile rewrites only its own
' sections in the existing document. Derived classes extend both directions through
' LoadSettingsFromXML and StoreSettingsIntoXML.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Linq
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadPlayoutCore5.MultiStation

''' <summary>
''' Implements INotifyPropertyChanged itself, but in this class only SoftwareType, ProfileName and
''' MultiStationEnabled raise it. Changes inside Startup, Connections and the other nested objects
''' raise PropertyChanged on those objects instead.
''' </summary>
Public Class PlayoutSettingsCore
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Registry path shared by all profiles. The static Last properties and the support-warning
    ''' date live directly under it in HKEY_CURRENT_USER. LoadProfile and SaveProfile also use it
    ''' under HKEY_LOCAL_MACHINE, with an Updates subkey, for the update settings.
    ''' </summary>
    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v5\Playout"

    ''' <summary>
    ''' Stored under the shared key rather than a profile key, so it can be read before any profile
    ''' has been chosen. An absent value reads as an empty string.
    ''' </summary>
    Public Shared Property LastProfile As String
        Get
            Return ReadString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "LastProfile", "")
        End Get
        Set(value As String)
            WriteString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "LastProfile", value, "")
        End Set
    End Property

    ''' <summary>
    ''' Booleans are stored as a DWORD of 1 or 0. Any nonzero stored value reads back as True, and
    ''' an absent value falls back to 0, which reads as False.
    ''' </summary>
    Public Shared Property LastQaeWasRunning As Boolean
        Get
            Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "LastQaeWasRunning", 0) <> 0
        End Get
        Set(value As Boolean)
            WriteDWord(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "LastQaeWasRunning", IIf(value, 1, 0), 0)
        End Set
    End Property

    ''' <summary>
    ''' Stored the same way as LastQaeWasRunning, under the same shared key.
    ''' </summary>
    Public Shared Property LastHadOnAirControl As Boolean
        Get
            Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "LastHadOnAirControl", 0) <> 0
        End Get
        Set(value As Boolean)
            WriteDWord(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "LastHadOnAirControl", IIf(value, 1, 0), 0)
        End Set
    End Property

    ''' <summary>
    ''' LoadProfile replaces a missing, unparseable or all-zero stored value with a fresh one.
    ''' SaveProfile writes the guid only when it builds a new document, so an existing file keeps
    ''' the guid element it already holds.
    ''' </summary>
    Public Property Guid As Guid

    ''' <summary>
    ''' Sets ProfileName first so that _SettingsFilename and _HkcuRegistryKey point at this profile,
    ''' then reads the XML file section by section. A value missing from the file takes the default
    ''' given in its read call, which is not always the field's initial value. If the file is absent
    ''' or cannot be parsed, the method creates a new Guid, may import legacy registry settings, and
    ''' resets the startup options. It returns True on every path, so callers cannot use the result
    ''' to tell whether a file was found.
    ''' </summary>
    Public Function LoadProfile(profileName As String, allowLegacyImport As Boolean) As Boolean
        ' The setter recomputes the paths only when the name differs from the current one. It
        ' relies on SoftwareType, so the typed constructor must already have set that.
        Me.ProfileName = profileName

        If File.Exists(Me._SettingsFilename) Then
            Dim xDoc As XDocument = Nothing
            Try
                ' Opening with shared read, write and delete access lets the file be read while
                ' another process still holds it open.
                Using stream As FileStream = File.Open(Me._SettingsFilename, FileMode.Open,
                                                    FileAccess.Read,
                                                    FileShare.ReadWrite Or FileShare.Delete)
                    xDoc = XDocument.Load(stream)
                End Using

            Catch ex As Exception

            End Try

            ' xDoc stays Nothing when opening or parsing throws, because the exception above is
            ' swallowed. A file that cannot be parsed is then handled like a missing one and drops
            ' through to the legacy-import path below.
            If xDoc IsNot Nothing Then

                ' Guid
                Dim guidStr As String = XmlFn.ReadSettingFromXml(xDoc, "./guid", "")
                ' Only a non-empty string goes on to TryParse. A missing element falls to the Else
                ' branch and gets a new guid.
                If guidStr > "" Then
                    If Not Guid.TryParse(guidStr, Me.Guid) Then Me.Guid = Guid.NewGuid()
                Else
                    Me.Guid = Guid.NewGuid()
                End If
                ' TryParse can succeed on an all-zero guid, which would not tell profiles apart,
                ' so that value is replaced as well.
                If Me.Guid.Equals(System.Guid.Empty) Then Me.Guid = Guid.NewGuid()


                ' Startup
                With Me.Startup
                    ' Startup values are read before MultiStationEnabled is set below, so that
                    ' setter can still override AutoOpenDatabase.
                    .AutoOpenDatabase = XmlFn.ReadSettingFromXml(Of Boolean)(xDoc, "./startup/autoOpenDatabase", False)
                    .InitialDatabase = XmlFn.ReadSettingFromXml(xDoc, "./startup/initialDatabase", "")
                    ' A missing value defaults to Always, the same as the field's initial value.
                    .AutoOpenStation = XmlFn.ReadSettingFromXml(Of OpenOnStartupEnum)(xDoc, "./startup/autoOpenStation",
                                                                                    OpenOnStartupEnum.Always)
                    .InitialStationId = XmlFn.ReadSettingFromXml(Of Integer)(xDoc, "./startup/initialStationId", 0)
                    .UseFirstScreen = XmlFn.ReadSettingFromXml(Of Boolean)(xDoc, "./startup/useFirstScreen", False)
                    .FirstScreen = XmlFn.ReadSettingFromXml(Of Integer)(xDoc, "./startup/firstScreen", 1)
                    .UseNumberOfScreens = XmlFn.ReadSettingFromXml(Of Boolean)(xDoc, "./startup/useNumberOfScreens",
                                                                              False)
                    .NumberOfScreens = XmlFn.ReadSettingFromXml(Of Integer)(xDoc, "./startup/numberOfScreens", 2)
                End With

                ' Multi-Station
                Me.MultiStationEnabled = XmlFn.ReadSettingFromXml(Of Boolean)(xDoc, "./multiStation/enabled", False)
                ' MultiStationEnabled was just read. If this read switches it from False to True,
                ' its setter forces Startup.AutoOpenDatabase to True, overriding the value read
                ' from the startup section. If the flag was already True from an earlier load,
                ' nothing is forced.
                With Me.MultiStation

                    ' Any exception while reading stations is swallowed. Stations added before the
                    ' exception occurred are kept.
                    Try
                        ' Collects every multiStation element anywhere under the root, so station
                        ' elements from all of them are merged into one list. The Select returns
                        ' each element unchanged, and a LINQ result is never Nothing, so the check
                        ' below always passes.
                        Dim stationsEl As IEnumerable(Of XElement) = xDoc.Root.Descendants(XName.Get("multiStation")) _
                                                                    .Select(Function(station) station)

                        If stationsEl IsNot Nothing Then
                            For Each station As XElement In stationsEl.Elements(XName.Get("station"))
                                ' Val takes the leading number of the id attribute, so id="3"
                                ' gives StationId 3. A missing mediaEngineMode element gives
                                ' SharedEngine.
                                Dim objIn As New MultiStationSettings() With {
                                      .StationId = Val(station.@id),
                                      .MediaEngineMode = XmlFn.ReadSettingFromXml(Of MediaEngineModeEnum)(station, "./mediaEngineMode",
                                          MediaEngineModeEnum.SharedEngine)
                                      }
                                ' Stations is not cleared first. A station id that is already
                                ' present, from this file or from an earlier load on the same
                                ' object, keeps its existing entry and the new one is dropped. For
                                ' two elements with id 3, only the first is added.
                                If Not .Stations.Where(Function(s) s.StationId = objIn.StationId).Any() Then
                                    .Stations.Add(objIn)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                End With

                ' Keyboard
                Me.Keyboard.UseLegacyPlayerShortcuts = XmlFn.ReadSettingFromXml(Of Boolean)(xDoc,
                                                                                        "./keyboard/useLegacyPlayerShortcuts",
                                                                                        False)

                ' Audio Editor
                With Me.AudioEditor
                    ' Only the first audioEditor element found is used. When there is none, the
                    ' editor settings keep their constructor defaults.
                    Dim audioEditorSettingsEl As XElement = xDoc.Root.Descendants(XName.Get("audioEditor")) _
                                                                    .FirstOrDefault()
                    If audioEditorSettingsEl IsNot Nothing Then
                        .SetXml(audioEditorSettingsEl)
                    End If
                End With

                ' On-Air Control
                With Me.OnAirControl
                    ' A missing element yields ModeA and LockAll. These differ from the None and
                    ' NoLocking initial values in OnAirControlSettings, so an object that is never
                    ' loaded behaves differently from one loaded from a file that lacks these
                    ' elements.
                    .ControlMode = XmlFn.ReadSettingFromXml(xDoc, "./onAirControl/controlMode",
                                                            Global.GaldeLio.MyriadDatabaseCore5.OnAirControl.ControlModeEnum.ModeA)
                    .LockLevel = XmlFn.ReadSettingFromXml(xDoc, "./onAirControl/lockLevel",
                                                          Global.GaldeLio.MyriadDatabaseCore5.OnAirControl.LockLevelEnum.LockAll)
                    .TakeAtLogStart = XmlFn.ReadSettingFromXml(xDoc, "./onAirControl/takeAtLogStart", True)
                End With

                ' System Logging
                Me.Logging.LogGoPressesInDirectory = XmlFn.ReadSettingFromXml(Of Boolean)(xDoc,
                                                                                      "./logging/logGoPressesInDirectory",
                                                                                      False)

                ' Connections
                With Me.Connections
                    ' Timeouts, logging level and both API keys use their current values as
                    ' defaults. Elements missing from the file therefore leave the class defaults
                    ' in place, including the randomly generated keys.
                    .SubscriberTimeout = XmlFn.ReadSettingFromXml(Of TimeSpan)(xDoc, "./connections/subscriberTimeout",
                                                                             .SubscriberTimeout)
                    .ServerMessageTimeout = XmlFn.ReadSettingFromXml(Of TimeSpan)(xDoc,
                                                                                "./connections/serverMessageTimeout",
                                                                                .ServerMessageTimeout)
                    .ServiceLoggingLevel =
                        XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceLoggingLevel",
                                                 .ServiceLoggingLevel)
                    .XKeysSupportEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/XKeysSupportEnabled", False)
                    .XKeysButtonSafetyMode = XmlFn.ReadSettingFromXml(xDoc, "./connections/XKeysButtonSafetyMode",
                                                                      ButtonsSafetyModeEnum.Normal)
                    .XKeysShowEmptyFavourites = XmlFn.ReadSettingFromXml(xDoc, "./connections/XKeysShowEmptyFavourites",
                                                                         False)
                    .MidiControllerSupportEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/MidiControllerSupportEnabled", False)
                    .MidiControllerDeviceType = XmlFn.ReadSettingFromXml(xDoc, "./connections/MidiControllerDeviceType",
                                                                         ConnectionSettings.MidiControllerDeviceTypeEnum.KorgNanoKontrol2)
                    .CmdProcessorTcpListenerEnabled = XmlFn.ReadSettingFromXml(xDoc,
                                                                               "./connections/cmdProcessorTcpListenerEnabled",
                                                                               False)
                    .CmdProcessorTcpListenerPort = XmlFn.ReadSettingFromXml(xDoc,
                                                                            "./connections/cmdProcessorTcpListenerPort",
                                                                            6950)
                    .CmdProcessorUdpListenerEnabled = XmlFn.ReadSettingFromXml(xDoc,
                                                                               "./connections/cmdProcessorUdpListenerEnabled",
                                                                               False)
                    .CmdProcessorUdpListenerPort = XmlFn.ReadSettingFromXml(xDoc,
                                                                            "./connections/cmdProcessorUdpListenerPort",
                                                                            6959)
                    .CmdProcessorSerialPortEnabled = XmlFn.ReadSettingFromXml(xDoc,
                                                                              "./connections/cmdProcessorSerialPortEnabled",
                                                                              False)
                    .CmdProcessorSerialPort = XmlFn.ReadSettingFromXml(xDoc, "./connections/cmdProcessorSerialPort",
                                                                       "COM1")
                    .ServiceHostHttpEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceHostHttpEnabled",
                                                                          False)
                    ' The HTTP port is set to 9180 on every load instead of being read from the
                    ' file. SaveProfile does not write it either.
                    .ServiceHostHttpPort = 9180
                    ' CStr(Nothing) makes the default a null string, so a missing element leaves
                    ' EngineReference as Nothing.
                    .EngineReference = XmlFn.ReadSettingFromXml(xDoc, "./connections/engineReference", CStr(Nothing))
                    ' RequireOpenApiReadKey is read before RequireOpenApiWriteKey. Setting the
                    ' read flag to True also forces the write flag to True, but the write flag
                    ' read next then overwrites it with the file's value.
                    .RequireOpenApiReadKey = XmlFn.ReadSettingFromXml(xDoc, "./connections/requireOpenApiReadKey", True)
                    .OpenApiReadKey = XmlFn.ReadSettingFromXml(xDoc, "./connections/openApiReadKey",
                                                                 .OpenApiReadKey)
                    .RequireOpenApiWriteKey = XmlFn.ReadSettingFromXml(xDoc, "./connections/requireOpenApiWriteKey",
                                                                         True)
                    .OpenApiWriteKey =
                        XmlFn.ReadSettingFromXml(xDoc, "./connections/openApiWriteKey",
                                                 .OpenApiWriteKey)
                    .ShowAnywhereConnectionCount = XmlFn.ReadSettingFromXml(xDoc,
                                                                            "./connections/showAnywhereConnectionCount",
                                                                            True)

                End With

                'Updates
                With Me.Updates
                    ' Update settings come from HKEY_LOCAL_MACHINE under the shared key's Updates
                    ' subkey, not from the XML file. A missing UpdateSource reads as 1, the
                    ' BRServers member. A missing location falls back to DefaultSourceLocation.
                    .UpdateSource = ReadDWord(HiveConstants.HKEY_LOCAL_MACHINE,
                                              SharedHkcuRegistryKey & "\Updates",
                                              "UpdateSource", 1)
                    .CustomSourceLocation = ReadString(HiveConstants.HKEY_LOCAL_MACHINE,
                                                       SharedHkcuRegistryKey & "\Updates",
                                                       "CustomSourceLocation", Me.Updates.DefaultSourceLocation)
                End With

                ' Let derived classes load stuff in from the settings file
                Me.LoadSettingsFromXML(xDoc)
                ' The derived hook's return value is ignored: the load counts as successful once
                ' the file has been parsed.
                Return True
            End If
        End If

        'There is no settings file, therefore no guid; make one.
        Me.Guid = Guid.NewGuid()

        ' A legacy import is attempted only when the caller allows it. A successful import is
        ' saved straight away, so the next LoadProfile finds a file and skips this path.
        If allowLegacyImport Then
            ___BRDebug.Append("Loading legacy profile", DebugMode.Normal, DebugIndent.None)
            If LoadLegacyProfile(profileName) Then
                Me.SaveProfile()
            End If
        End If

        ' These resets run after any SaveProfile above. The saved file therefore holds the
        ' imported startup values, while the in-memory object uses these defaults. With no file,
        ' the database is never opened automatically.
        Me.Startup.AutoOpenDatabase = False
        Me.Startup.InitialDatabase = ""
        Me.Startup.AutoOpenStation = OpenOnStartupEnum.Always
        Me.Startup.InitialStationId = 0

        Return True
    End Function

    ''' <summary>
    ''' Lets derived classes load their own settings from the settings file
    ''' </summary>
    Protected Overridable Function LoadSettingsFromXML(xDoc As XDocument) As Boolean

        ' The base implementation reads nothing. Overrides receive the whole parsed document after
        ' all base sections have been applied.
        Return True
    End Function

    ''' <summary>
    ''' Reloads the existing file and replaces only the sections this class owns. The guid element,
    ''' derived-class elements and any other elements already in the file are kept. Each owned
    ''' section is found or created, then emptied with RemoveAll before it is refilled, so removed
    ''' stations and stale children do not remain. Returns False when no filename has been set or
    ''' when the write fails.
    ''' </summary>
    Public Function SaveProfile() As Boolean
        ' VB string comparison treats Nothing and an empty string as equal. Both mean no profile
        ' has been loaded, and nothing is written.
        If _SettingsFilename = Nothing Then Return False

        Dim xDoc As XDocument = Nothing
        ' A file that cannot be read or parsed is ignored and a fresh document is built below.
        ' That fresh document drops any elements the old file held.
        If File.Exists(Me._SettingsFilename) Then
            Try
                Using stream As FileStream = File.Open(Me._SettingsFilename, FileMode.Open,
                                                    FileAccess.Read,
                                                    FileShare.ReadWrite Or FileShare.Delete)
                    xDoc = XDocument.Load(stream)
                End Using

            Catch ex As Exception

            End Try
        End If
        If xDoc Is Nothing Then
            xDoc = New XDocument()
            ' Only a new document gets a guid element, taken from the current Guid.
            xDoc.Add(New XElement(XName.Get("playoutSettings"),
                                  New XElement(XName.Get("guid"), Me.Guid)))
        End If
        Dim objEl As XElement = xDoc.Root

        With Me.MultiStation
            ' RemoveAll also strips attributes. The multiStation element is rebuilt from the
            ' enabled flag plus one station element per entry, each with the id attribute and
            ' mediaEngineMode child that LoadProfile reads back.
            Dim parentEl As XElement = XmlFn.GetOrCreateElement(objEl, XName.Get("multiStation"))
            parentEl.RemoveAll()
            parentEl.Add(
                         XmlFn.ToXElement(Me.MultiStationEnabled, XName.Get("enabled")))

            For Each stationEl As XElement In .Stations.Select(Function(s) _
                                                                      New XElement(XName.Get("station"),
                                                                                   New XAttribute(XName.Get("id"), s.StationId),
                                                                                   XmlFn.ToXElement(s.MediaEngineMode, XName.Get("mediaEngineMode")))).ToList
                parentEl.Add(stationEl)
            Next
        End With

        ' Startup
        With Me.Startup
            Dim parentEl As XElement = XmlFn.GetOrCreateElement(objEl, XName.Get("startup"))
            parentEl.RemoveAll()

            parentEl.Add(XmlFn.ToXElement(.AutoOpenDatabase, XName.Get("autoOpenDatabase")))
            parentEl.Add(XmlFn.ToXElement(.InitialDatabase, XName.Get("initialDatabase")))
            parentEl.Add(XmlFn.ToXElement(.AutoOpenStation, XName.Get("autoOpenStation")))
            parentEl.Add(XmlFn.ToXElement(.InitialStationId, XName.Get("initialStationId")))
            parentEl.Add(XmlFn.ToXElement(.UseFirstScreen, XName.Get("useFirstScreen")))
            parentEl.Add(XmlFn.ToXElement(.FirstScreen, XName.Get("firstScreen")))
            parentEl.Add(XmlFn.ToXElement(.UseNumberOfScreens, XName.Get("useNumberOfScreens")))
            parentEl.Add(XmlFn.ToXElement(.NumberOfScreens, XName.Get("numberOfScreens")))
        End With

        ' Keyboard
        With Me.Keyboard
            Dim parentEl As XElement = XmlFn.GetOrCreateElement(objEl, XName.Get("keyboard"))
            parentEl.RemoveAll()

            parentEl.Add(XmlFn.ToXElement(.UseLegacyPlayerShortcuts, XName.Get("useLegacyPlayerShortcuts")))
        End With

        ' Audio Editor
        With Me.AudioEditor
            Dim parentEl As XElement = XmlFn.GetOrCreateElement(objEl, XName.Get("audioEditor"))
            parentEl.RemoveAll()

            ' The editor settings serialise themselves. Their descendant elements are copied under
            ' audioEditor, and LoadProfile hands that element back through SetXml.
            parentEl.Add(_AudioEditor.GetXML.Descendants())
        End With

        ' On-Air Control
        With Me.OnAirControl
            Dim parentEl As XElement = XmlFn.GetOrCreateElement(objEl, XName.Get("onAirControl"))
            parentEl.RemoveAll()

            parentEl.Add(XmlFn.ToXElement(.ControlMode, XName.Get("controlMode")))
            parentEl.Add(XmlFn.ToXElement(.LockLevel, XName.Get("lockLevel")))
            parentEl.Add(XmlFn.ToXElement(.TakeAtLogStart, XName.Get("takeAtLogStart")))
        End With

        ' Logging
        With Me.Logging
            Dim parentEl As XElement = XmlFn.GetOrCreateElement(objEl, XName.Get("logging"))
            parentEl.RemoveAll()

            parentEl.Add(XmlFn.ToXElement(.LogGoPressesInDirectory, XName.Get("logGoPressesInDirectory")))
        End With

        ' Connections
        With Me.Connections
            Dim parentEl As XElement = XmlFn.GetOrCreateElement(objEl, XName.Get("connections"))
            parentEl.RemoveAll()

            ' ServiceHostHttpPort is not among these elements. This matches LoadProfile, which
            ' always sets the port to 9180.
            parentEl.Add(XmlFn.ToXElement(.SubscriberTimeout, XName.Get("subscriberTimeout")),
                         XmlFn.ToXElement(.ServerMessageTimeout, XName.Get("serverMessageTimeout")),
                         XmlFn.ToXElement(.ServiceLoggingLevel, XName.Get("serviceLoggingLevel")),
                         XmlFn.ToXElement(.XKeysSupportEnabled, XName.Get("XKeysSupportEnabled")),
                         XmlFn.ToXElement(.XKeysButtonSafetyMode, XName.Get("XKeysButtonSafetyMode")),
                         XmlFn.ToXElement(.XKeysShowEmptyFavourites, XName.Get("XKeysShowEmptyFavourites")),
                         XmlFn.ToXElement(.MidiControllerSupportEnabled, XName.Get("MidiControllerSupportEnabled")),
                         XmlFn.ToXElement(.MidiControllerDeviceType, XName.Get("MidiControllerDeviceType")),
                         XmlFn.ToXElement(.CmdProcessorTcpListenerEnabled, XName.Get("cmdProcessorTcpListenerEnabled")),
                         XmlFn.ToXElement(.CmdProcessorTcpListenerPort, XName.Get("cmdProcessorTcpListenerPort")),
                         XmlFn.ToXElement(.CmdProcessorUdpListenerEnabled, XName.Get("cmdProcessorUdpListenerEnabled")),
                         XmlFn.ToXElement(.CmdProcessorUdpListenerPort, XName.Get("cmdProcessorUdpListenerPort")),
                         XmlFn.ToXElement(.CmdProcessorSerialPortEnabled, XName.Get("cmdProcessorSerialPortEnabled")),
                         XmlFn.ToXElement(.CmdProcessorSerialPort, XName.Get("cmdProcessorSerialPort")),
                         XmlFn.ToXElement(.ServiceHostHttpEnabled, XName.Get("serviceHostHttpEnabled")),
                         XmlFn.ToXElement(.ShowAnywhereConnectionCount, XName.Get("showAnywhereConnectionCount")),
                         XmlFn.ToXElement(.EngineReference, XName.Get("engineReference")),
                         XmlFn.ToXElement(.RequireOpenApiReadKey, XName.Get("requireOpenApiReadKey")),
                         XmlFn.ToXElement(.OpenApiReadKey, XName.Get("openApiReadKey")),
                         XmlFn.ToXElement(.RequireOpenApiWriteKey, XName.Get("requireOpenApiWriteKey")),
                         XmlFn.ToXElement(.OpenApiWriteKey, XName.Get("openApiWriteKey")))

        End With


        With Me.Updates
            ' Update settings go to HKEY_LOCAL_MACHINE, not the file. Val turns the enum into its
            ' number, so BRServers is stored as 1, which is also LoadProfile's default when the
            ' value is absent.
            WriteDWord(HiveConstants.HKEY_LOCAL_MACHINE, SharedHkcuRegistryKey & "\Updates", "UpdateSource", Val(.UpdateSource), 1)
            WriteString(HiveConstants.HKEY_LOCAL_MACHINE, SharedHkcuRegistryKey & "\Updates", "CustomSourceLocation",
                        .CustomSourceLocation, Me.Updates.DefaultSourceLocation)
        End With

        ' Derived classes add their elements to the root before the save, so their data goes into
        ' the same file write.
        StoreSettingsIntoXML(objEl)

        Try
            ' Saving the root element writes the whole tree to the path. Any exception is reported
            ' and turned into a False result instead of propagating.
            objEl.Save(_SettingsFilename)
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"saving the playout settings to '{Me._SettingsFilename}'", ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lets derived classes push their own settings into the xml settings file
    ''' </summary>
    Protected Overridable Function StoreSettingsIntoXML(xml As XElement) As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Load a profile from the legacy settings in the windows registry (c. 2016)
    ''' </summary>
    Public Overridable Function LoadLegacyProfile(profile As String) As Boolean
        ' Legacy settings live under a fixed older key in HKEY_LOCAL_MACHINE. Only audio-editor
        ' values are imported here; overrides may import more.
        Dim oldKey As String = "SOFTWARE\PrinoVik\AudioSettings\Profiles\" & profile

        ' An empty or missing profile name returns False before any registry access. The KeyExists
        ' check next also returns False for any result of zero or more.
        If profile = Nothing Then Return False
        If KeyExists(HiveConstants.HKEY_LOCAL_MACHINE, oldKey) >= 0 Then Return False

        With Me.AudioEditor
            ' The current EditorFilename is the fallback. The editor counts as enabled only when
            ' the result is a non-empty filename.
            .EditorFilename = ReadString(HiveConstants.HKEY_LOCAL_MACHINE, oldKey & "\AudioEditor", "ExternalFilename",
                                         .EditorFilename)
            .IsEnabled = .EditorFilename > ""
            ' Clearing the path first makes an empty string the fallback. A missing registry value
            ' is then detected below instead of reusing the constructor's temp path.
            .TemporaryFilesPath = ""
            .TemporaryFilesPath = ReadString(HiveConstants.HKEY_LOCAL_MACHINE, oldKey & "\AudioEditor", "TemporaryPath",
                                             .TemporaryFilesPath)
            ' Trailing backslashes are removed one at a time, so a stored path ending in two
            ' backslashes loses both of them.
            Do While .TemporaryFilesPath.EndsWith("\")
                .TemporaryFilesPath = .TemporaryFilesPath.Remove(.TemporaryFilesPath.Length - 1)
            Loop
            ' The custom path is used only if the registry held one. Otherwise the system temp
            ' path is filled in but left switched off.
            .UseTemporaryFilesPath = (.TemporaryFilesPath > "")
            If .TemporaryFilesPath = "" Then .TemporaryFilesPath = IO.Path.GetTempPath

            ' A missing Priority value reads as 2, which maps to Normal below.
            Dim ae_PriorityClass As Integer = ReadDWord(HiveConstants.HKEY_LOCAL_MACHINE, oldKey & "\AudioEditor", "Priority", 2)
            ' RunAtIdleSpeed overrides the numeric priority. Otherwise 0 maps to Idle, 1 to
            ' BelowNormal, 2 or -1 to Normal, and 5 through 8 to AboveNormal. Anything else, such
            ' as 3 or 9, maps to Normal.
            If ReadDWord(HiveConstants.HKEY_LOCAL_MACHINE, oldKey & "\AudioEditor", "RunAtIdleSpeed", 0) <> 0 Then
                .PriorityClass = ProcessPriorityEnum.Idle
            Else
                Select Case ae_PriorityClass
                    Case 0
                        .PriorityClass = ProcessPriorityEnum.Idle
                    Case 1
                        .PriorityClass = ProcessPriorityEnum.BelowNormal
                    Case 2, -1
                        .PriorityClass = ProcessPriorityEnum.Normal
                    Case 5 To 8
                        .PriorityClass = ProcessPriorityEnum.AboveNormal
                    Case Else
                        .PriorityClass = ProcessPriorityEnum.Normal
                End Select
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' Sets the defaults that do not depend on the software type. The typed constructor calls this
    ''' first.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Must tell the license checker what level of licensing this class is capable of supporting
        Dim lc As New PlayoutCoreLicenseChecker()

        ' Even an instance that is never loaded or saved has a Guid. LoadProfile may replace it.
        Me.Guid = Guid.NewGuid()

        With Me.AudioEditor
            .UseTemporaryFilesPath = False
            .TemporaryFilesPath = IO.Path.GetTempPath()
            .IsEnabled = False
            ' Normalises EditorFilename from Nothing to empty, so LoadLegacyProfile can use it as
            ' a ReadString fallback and test it as a string.
            If .EditorFilename Is Nothing Then .EditorFilename = ""
            .PriorityClass = ProcessPriorityEnum.Normal
        End With
    End Sub

    ''' <summary>
    ''' Sets SoftwareType before any profile is loaded, because the ProfileName setter depends on
    ''' it. Then chooses the update location used when no custom one is stored. The scheduler and
    ''' asset manager types get the schedule location. Every other type ends with the playout
    ''' location, including the recorder, which keeps the field's initial value.
    ''' </summary>
    Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
        ' MyClass.New runs this class's parameterless constructor even when called from a derived
        ' class, so the defaults are in place before the type is applied.
        MyClass.New()
        Me.SoftwareType = softwareType

        Select Case _SoftwareType
            Case LocationInfo.SoftwareTypeEnum.RADPRECORDER5
            Case LocationInfo.SoftwareTypeEnum.RADPSCHEDULER5, LocationInfo.SoftwareTypeEnum.ASSETMANAGER
                Me.Updates.DefaultSourceLocation = UpdateSettings.SCHEDULE5_UPDATE_LOCATION
            Case LocationInfo.SoftwareTypeEnum.RADPPLAYOUT5 Or LocationInfo.SoftwareTypeEnum.NO_HARDWARE
                Me.Updates.DefaultSourceLocation = UpdateSettings.PLAYOUT5_UPDATE_LOCATION
            Case Else
                Me.Updates.DefaultSourceLocation = UpdateSettings.PLAYOUT5_UPDATE_LOCATION
        End Select
    End Sub

    ''' <summary>
    ''' Starts at the numeric value 0; the parameterless constructor leaves it there.
    ''' </summary>
    Private _SoftwareType As LocationInfo.SoftwareTypeEnum = 0

    ''' <summary>
    ''' The setter is private, so only the typed constructor changes the type. Paths derived in
    ''' ProfileName cannot go out of step because of a later type change.
    ''' </summary>
    Public Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Get
            Return _SoftwareType
        End Get
        Private Set(value As LocationInfo.SoftwareTypeEnum)
            If Me._SoftwareType.Equals(value) = False Then
                _SoftwareType = value
                NotifyPropertyChanged("SoftwareType")
            End If
        End Set
    End Property

    Private _ProfileName As String

    ''' <summary>
    ''' Setting the name derives two things: the per-profile registry key used by LastDatabase and
    ''' LastStationId, and the settings filename used by LoadProfile and SaveProfile. The engine
    ''' type gets its own file and key, and the scheduler and asset manager share another. Every
    ''' other type uses the playout pair.
    ''' </summary>
    Public Property ProfileName As String
        Get
            Return _ProfileName
        End Get
        Set(value As String)
            ' The Nothing check makes the first assignment always run, even when the value
            ' assigned is Nothing. Assigning the same name again later does nothing, so the paths
            ' are not recomputed.
            If _ProfileName Is Nothing OrElse _ProfileName.Equals(value) = False Then
                Me._ProfileName = value
                Me.NotifyPropertyChanged("ProfileName")

                Select Case Me._SoftwareType
                    Case LocationInfo.SoftwareTypeEnum.RADPPLAYOUT5
                        ' For example, profile Studio1 on the engine type gives a key ending in
                        ' Studio1 plus the PlayoutEngine subpath. Its file is
                        ' PlayoutEngineSettings.xml in that profile's local files directory.
                        Me._HkcuRegistryKey = "SOFTWARE\GaldeLio\Profiles\" & Me._ProfileName & "\Myriad v5\PlayoutEngine"
                    Case LocationInfo.SoftwareTypeEnum.RADPSCHEDULER5, LocationInfo.SoftwareTypeEnum.ASSETMANAGER
                        Me._HkcuRegistryKey = "SOFTWARE\GaldeLio\Profiles\" & Me._ProfileName & "\Myriad v5\Schedule"
                    Case Else
                        Me._HkcuRegistryKey = "SOFTWARE\GaldeLio\Profiles\" & Me._ProfileName & "\Myriad v5\Playout"
                End Select

                Select Case Me.SoftwareType
                    Case LocationInfo.SoftwareTypeEnum.RADPPLAYOUT5
                        ' Playout Engine software (headless) uses a different shared directory so as to have 
                        ' a different configuration file to the assisted/attended station to avoid both pointing to 
                        ' the same position file and causing a conflict.
                        Me._SettingsFilename = MediaEngCoreShared.GetMyriadLocalFilesDirectory(Me._ProfileName) & "\PlayoutEngineSettings.xml"
                    Case LocationInfo.SoftwareTypeEnum.RADPSCHEDULER5, LocationInfo.SoftwareTypeEnum.ASSETMANAGER
                        Me._SettingsFilename = MediaEngCoreShared.GetMyriadLocalFilesDirectory(Me._ProfileName) & "\ScheduleSettings.xml"
                    Case Else
                        Me._SettingsFilename = MediaEngCoreShared.GetMyriadLocalFilesDirectory(Me._ProfileName) & "\PlayoutSettings.xml"
                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both stay empty until ProfileName is set. Derived classes can read them, and SaveProfile
    ''' refuses to write while the filename is empty.
    ''' </summary>
    Protected _HkcuRegistryKey As String = ""
    Protected _SettingsFilename As String = ""
    ''' <summary>
    ''' Each nested settings object is created once and exposed through a read-only property.
    ''' Bindings to these objects stay valid across LoadProfile calls, which update their members in
    ''' place.
    ''' </summary>
    Private _Startup As New StartupSettings()
    Private _MultiStationEnabled As Boolean = False
    Private _MultiStation As New MultiStationModeSettings()
    Private _Keyboard As New KeyboardSettings()
    Private _OnAirControl As New OnAirControlSettings()
    Private _AudioEditor As New MediaEditorSettings()
    Private _Connections As New ConnectionSettings()
    Private _Updates As New UpdateSettings()
    Private _Logging As New LoggingSettings()


    ''' <summary>
    ''' Read and written in the registry under the per-profile key on every access, with no caching
    ''' and no change notification. ProfileName must be set first for the value to belong to the
    ''' right profile.
    ''' </summary>
    Public Property LastDatabase As String
        Get
            Return ReadString(HiveConstants.HKEY_CURRENT_USER, _HkcuRegistryKey, "LastDatabase", "")
        End Get
        Set(value As String)
            WriteString(HiveConstants.HKEY_CURRENT_USER, _HkcuRegistryKey, "LastDatabase", value, "")
        End Set
    End Property

    ''' <summary>
    ''' Stored as a DWORD under the same per-profile key. An absent value reads as 0.
    ''' </summary>
    Public Property LastStationId As Integer
        Get
            Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, _HkcuRegistryKey, "LastStationId", 0)
        End Get
        Set(value As Integer)
            WriteDWord(HiveConstants.HKEY_CURRENT_USER, _HkcuRegistryKey, "LastStationId", value, 0)
        End Set
    End Property

    Public ReadOnly Property Startup As StartupSettings
        Get
            Return _Startup
        End Get
    End Property

    ''' <summary>
    ''' Turning multi-station on also switches Startup.AutoOpenDatabase on. Turning it off leaves
    ''' that option as it is.
    ''' </summary>
    Public Property MultiStationEnabled As Boolean
        Get
            Return _MultiStationEnabled
        End Get
        Set(value As Boolean)
            If Me._MultiStationEnabled.Equals(value) = False Then
                Me._MultiStationEnabled = value

                If Me._MultiStationEnabled Then
                    Me.Startup.AutoOpenDatabase = True
                End If

                Me.NotifyPropertyChanged(NameOf(Me.MultiStationEnabled))
            End If
        End Set
    End Property

    Public ReadOnly Property MultiStation As MultiStationModeSettings
        Get
            Return _MultiStation
        End Get
    End Property

    Public ReadOnly Property Keyboard As KeyboardSettings
        Get
            Return _Keyboard
        End Get
    End Property

    Public ReadOnly Property OnAirControl As OnAirControlSettings
        Get
            Return _OnAirControl
        End Get
    End Property

    Public ReadOnly Property AudioEditor As MediaEditorSettings
        Get
            Return _AudioEditor
        End Get
    End Property

    Public ReadOnly Property Connections As ConnectionSettings
        Get
            Return _Connections
        End Get
    End Property


    Public ReadOnly Property Updates As UpdateSettings
        Get
            Return _Updates
        End Get
    End Property

    ''' <summary>
    ''' Stored as a round-trip format string under the shared key. Assigning Nothing deletes the
    ''' value, and a missing or unparseable string reads back as no date.
    ''' </summary>
    Public Shared Property SuppressSupportExpiredWarningUntilUtc As Date?
        Get
            Dim str As String = ReadString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SuppressSupportExpiredWarningUntilUtc", "")
            Dim date_ As Date
            If str > "" AndAlso Date.TryParse(str,
                                              date_) Then
                Return New Date?(date_)
            Else
                Return New Date?()
            End If
        End Get
        Set(value As Date?)
            If value.HasValue Then
                WriteString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SuppressSupportExpiredWarningUntilUtc", value.Value.ToString("o"), "")
            Else
                DeleteValue(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SuppressSupportExpiredWarningUntilUtc")
            End If
        End Set
    End Property

    Public ReadOnly Property Logging As LoggingSettings
        Get
            Return _Logging
        End Get
    End Property

    '''<summary>For Metering</summary>
    Protected ReadOnly _MetricsWatcher As New ObjectWatcher(Me)

    ''' <summary>
    ''' Builds a key from 16 bytes of cryptographic randomness, written as 32 lowercase hex digits
    ''' after a fixed text prefix, 40 characters in all. ConnectionSettings calls it for each of its
    ''' key fields on construction, so every new instance starts with two distinct keys until
    ''' LoadProfile reads stored ones.
    ''' </summary>
    Private Shared Function NewApiKey() As String
        Dim bytes(15) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return "changeme" & BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
    End Function


    ''' <summary>
    ''' AutoOpenDatabase starts True here. LoadProfile uses False when the file lacks the value, and
    ''' resets it to False when no file exists.
    ''' </summary>
    Public Class StartupSettings
        Implements INotifyPropertyChanged

        Private _AutoOpenDatabase As Boolean = True

        Public Property AutoOpenDatabase As Boolean
            Get
                Return _AutoOpenDatabase
            End Get
            Set(value As Boolean)
                If Me._AutoOpenDatabase.Equals(value) = False Then
                    Me._AutoOpenDatabase = value
                    NotifyPropertyChanged(NameOf(Me.AutoOpenDatabase))
                End If
            End Set
        End Property

        Private _InitialDatabase As String = ""

        Public Property InitialDatabase As String
            Get
                Return _InitialDatabase
            End Get

            Set(value As String)
                ' The Nothing check means a current value of Nothing is always replaced and
                ' notified, even when the new value is also Nothing.
                If Me._InitialDatabase Is Nothing OrElse Me._InitialDatabase.Equals(value) = False Then
                    Me._InitialDatabase = value
                    NotifyPropertyChanged(NameOf(Me.InitialDatabase))
                End If
            End Set
        End Property

        Private _AutoOpenStation As OpenOnStartupEnum = OpenOnStartupEnum.Always

        Public Property AutoOpenStation As OpenOnStartupEnum
            Get
                Return _AutoOpenStation
            End Get
            Set(value As OpenOnStartupEnum)
                If Me._AutoOpenStation.Equals(value) = False Then
                    Me._AutoOpenStation = value
                    NotifyPropertyChanged(NameOf(Me.AutoOpenStation))
                End If
            End Set
        End Property

        Private _InitialStationId As Integer = 0

        Public Property InitialStationId As Integer

            Get
                Return _InitialStationId
            End Get

            Set(value As Integer)
                If Me._InitialStationId.Equals(value) = False Then
                    Me._InitialStationId = value
                    NotifyPropertyChanged(NameOf(Me.InitialStationId))
                End If
            End Set
        End Property

        Private _UseNumberOfScreens As Boolean = False

        Public Property UseNumberOfScreens As Boolean
            Get
                Return _UseNumberOfScreens
            End Get
            Set(value As Boolean)
                If Me._UseNumberOfScreens.Equals(value) = False Then
                    Me._UseNumberOfScreens = value
                    NotifyPropertyChanged(NameOf(Me.UseNumberOfScreens))
                End If
            End Set
        End Property

        ''' <summary>
        ''' The initial values of 2 screens and first screen 1 match the fallbacks LoadProfile uses
        ''' for missing elements.
        ''' </summary>
        Private _NumberOfScreens As Integer = 2

        Public Property NumberOfScreens As Integer
            Get
                Return _NumberOfScreens
            End Get

            Set(value As Integer)
                If Me._NumberOfScreens.Equals(value) = False Then
                    Me._NumberOfScreens = value
                    NotifyPropertyChanged(NameOf(Me.NumberOfScreens))
                End If
            End Set
        End Property

        Private _UseFirstScreen As Boolean = False

        Public Property UseFirstScreen As Boolean
            Get
                Return _UseFirstScreen
            End Get

            Set(value As Boolean)
                If Me._UseFirstScreen.Equals(value) = False Then
                    Me._UseFirstScreen = value
                    NotifyPropertyChanged(NameOf(Me.UseFirstScreen))
                End If
            End Set

        End Property

        Private _FirstScreen As Integer = 1

        Public Property FirstScreen As Integer

            Get
                Return _FirstScreen
            End Get

            Set(value As Integer)
                If Me._FirstScreen.Equals(value) = False Then
                    Me._FirstScreen = value
                    NotifyPropertyChanged(NameOf(Me.FirstScreen))
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    ''' <summary>
    ''' Wraps the station list. Additions and removals are announced by the ObservableCollection's
    ''' own CollectionChanged event, not by this class's PropertyChanged.
    ''' </summary>
    Public Class MultiStationModeSettings
        Implements INotifyPropertyChanged


        ''' <summary>
        ''' The collection itself accepts duplicate station ids; only LoadProfile checks for an
        ''' existing id before adding.
        ''' </summary>
        Private _Stations As New ObservableCollection(Of MultiStationSettings)

        Public ReadOnly Property Stations As ObservableCollection(Of MultiStationSettings)
            Get
                Return _Stations
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    Public Class KeyboardSettings
        Implements INotifyPropertyChanged

        Private _UseLegacyPlayerShortcuts As Boolean

        Public Property UseLegacyPlayerShortcuts As Boolean

            Get
                Return _UseLegacyPlayerShortcuts
            End Get

            Set(value As Boolean)
                If Me._UseLegacyPlayerShortcuts.Equals(value) = False Then
                    Me._UseLegacyPlayerShortcuts = value
                    NotifyPropertyChanged(NameOf(Me.UseLegacyPlayerShortcuts))
                End If
            End Set

        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    ''' <summary>
    ''' Field defaults here apply only to objects that are never loaded, because LoadProfile
    ''' supplies its own fallbacks.
    ''' </summary>
    Public Class OnAirControlSettings
        Implements INotifyPropertyChanged

        Private _ControlMode As OnAirControl.ControlModeEnum = Global.GaldeLio.MyriadDatabaseCore5.OnAirControl.ControlModeEnum.None

        Public Property ControlMode As OnAirControl.ControlModeEnum
            Get
                Return _ControlMode
            End Get
            Set(value As OnAirControl.ControlModeEnum)
                If Me._ControlMode.Equals(value) = False Then
                    Me._ControlMode = value
                    Me.NotifyPropertyChanged(NameOf(Me.ControlMode))
                End If
            End Set
        End Property

        Private _LockLevel As OnAirControl.LockLevelEnum = Global.GaldeLio.MyriadDatabaseCore5.OnAirControl.LockLevelEnum.NoLocking

        Public Property LockLevel As OnAirControl.LockLevelEnum
            Get
                Return _LockLevel
            End Get
            Set(value As OnAirControl.LockLevelEnum)
                If Me._LockLevel.Equals(value) = False Then
                    Me._LockLevel = value
                    Me.NotifyPropertyChanged(NameOf(Me.LockLevel))
                End If
            End Set
        End Property

        Private _TakeAtLogStart As Boolean = True

        Public Property TakeAtLogStart As Boolean
            Get
                Return _TakeAtLogStart
            End Get
            Set(value As Boolean)
                If Me._TakeAtLogStart.Equals(value) = False Then
                    Me._TakeAtLogStart = value
                    Me.NotifyPropertyChanged(NameOf(Me.TakeAtLogStart))
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    ''' <summary>
    ''' Used for Startup.AutoOpenStation. Both the field and LoadProfile default to Always.
    ''' </summary>
    Public Enum OpenOnStartupEnum
        Never = 0
        Prompt = 1
        Always = 2
    End Enum

    Public Enum ButtonsSafetyModeEnum
        Normal = 0
        Delayed = 1
        Disabled = 2
    End Enum

    ''' <summary>
    ''' The numbers matter. SaveProfile stores UpdateSource as its number in the registry, and
    ''' LoadProfile's default of 1 means BRServers, so renumbering would change the meaning of
    ''' stored values.
    ''' </summary>
    Public Enum SoftwareUpdatesSourceEnum
        Disabled = 0
        BRServers = 1
        BRServersAutoCheck = 2
        CustomLocation = 3
    End Enum


    Public Class ConnectionSettings
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Values start at 1 and carry Description attributes for display names. The first member
        ''' is both the field default and the load default.
        ''' </summary>
        Public Enum MidiControllerDeviceTypeEnum
            <Description("KORG nanoKONTROL2")>
            KorgNanoKontrol2 = 1

            <Description("Behringer X-TOUCH")>
            BehringerXTouch = 2
        End Enum

        ''' <summary>
        ''' Off is the initial level. LoadProfile keeps the current level when the file has none.
        ''' </summary>
        Private _ServiceLoggingLevel As LoggingLevelEnum = LoggingLevelEnum.Off

        Public Property ServiceLoggingLevel As LoggingLevelEnum
            Get
                Return _ServiceLoggingLevel
            End Get

            Set(value As LoggingLevelEnum)
                If Me._ServiceLoggingLevel.Equals(value) = False Then
                    Me._ServiceLoggingLevel = value
                    Me.NotifyPropertyChanged(NameOf(Me.ServiceLoggingLevel))

                End If
            End Set

        End Property
        ''' <summary>Controls whether Xkeys buttons can be used as virtual RADPCart buttons</summary>
        Private _XKeysSupportEnabled As Boolean

        ''' <summary> Controls whether Xkeys buttons can be used as virtual RADPCart buttons </summary>
        Public Property XKeysSupportEnabled As Boolean
            Get
                Return _XKeysSupportEnabled
            End Get
            Set(value As Boolean)
                If Me._XKeysSupportEnabled.Equals(value) = False Then
                    Me._XKeysSupportEnabled = value
                    Me.NotifyPropertyChanged(NameOf(Me.XKeysSupportEnabled))
                End If
            End Set
        End Property


        Private _XKeysButtonSafetyMode As ButtonsSafetyModeEnum = ButtonsSafetyModeEnum.Normal
        Public Property XKeysButtonSafetyMode As ButtonsSafetyModeEnum
            Get
                Return _XKeysButtonSafetyMode
            End Get
            Set(value As ButtonsSafetyModeEnum)
                If Not Me._XKeysButtonSafetyMode.Equals(value) Then
                    Me._XKeysButtonSafetyMode = value
                    Me.NotifyPropertyChanged(NameOf(Me.XKeysButtonSafetyMode))
                End If
            End Set
        End Property


        Private _XKeysShowEmptyFavourites As Boolean
        Public Property XKeysShowEmptyFavourites As Boolean
            Get
                Return _XKeysShowEmptyFavourites
            End Get
            Set(value As Boolean)
                If Me._XKeysShowEmptyFavourites.Equals(value) = False Then
                    Me._XKeysShowEmptyFavourites = value
                    Me.NotifyPropertyChanged(NameOf(Me.XKeysShowEmptyFavourites))
                End If
            End Set
        End Property

        Private _MidiControllerSupportEnabled As Boolean
        Public Property MidiControllerSupportEnabled As Boolean
            Get
                Return _MidiControllerSupportEnabled
            End Get
            Set(value As Boolean)
                If Me._MidiControllerSupportEnabled.Equals(value) = False Then
                    Me._MidiControllerSupportEnabled = value
                    Me.NotifyPropertyChanged(NameOf(MidiControllerSupportEnabled))
                End If
            End Set
        End Property

        Private _MidiControllerDeviceType As MidiControllerDeviceTypeEnum = MidiControllerDeviceTypeEnum.KorgNanoKontrol2
        Public Property MidiControllerDeviceType As MidiControllerDeviceTypeEnum
            Get
                Return _MidiControllerDeviceType
            End Get
            Set(value As MidiControllerDeviceTypeEnum)
                If Not Me._MidiControllerDeviceType.Equals(value) Then
                    Me._MidiControllerDeviceType = value
                    Me.NotifyPropertyChanged(NameOf(Me.MidiControllerDeviceType))
                End If
            End Set
        End Property

        Private _CmdProcessorTcpListenerEnabled As Boolean = False
        Public Property CmdProcessorTcpListenerEnabled As Boolean
            Get
                Return _CmdProcessorTcpListenerEnabled
            End Get
            Set(value As Boolean)
                If Me._CmdProcessorTcpListenerEnabled.Equals(value) = False Then
                    Me._CmdProcessorTcpListenerEnabled = value
                    Me.NotifyPropertyChanged(NameOf(Me.CmdProcessorTcpListenerEnabled))
                End If
            End Set
        End Property

        ''' <summary>
        ''' 6950 here, 6959 for UDP and COM1 for the serial port are also the fallbacks LoadProfile
        ''' uses when those elements are missing.
        ''' </summary>
        Private _CmdProcessorTcpListenerPort As Integer = 6950
        Public Property CmdProcessorTcpListenerPort As Integer
            Get
                Return _CmdProcessorTcpListenerPort
            End Get
            Set(value As Integer)
                If Me._CmdProcessorTcpListenerPort.Equals(value) = False Then
                    Me._CmdProcessorTcpListenerPort = value
                    Me.NotifyPropertyChanged(NameOf(Me.CmdProcessorTcpListenerPort))
                End If
            End Set
        End Property

        Private _CmdProcessorUdpListenerEnabled As Boolean = False
        Public Property CmdProcessorUdpListenerEnabled As Boolean
            Get
                Return _CmdProcessorUdpListenerEnabled
            End Get
            Set(value As Boolean)
                If Me._CmdProcessorUdpListenerEnabled.Equals(value) = False Then
                    Me._CmdProcessorUdpListenerEnabled = value
                    Me.NotifyPropertyChanged(NameOf(Me.CmdProcessorUdpListenerEnabled))
                End If
            End Set
        End Property

        Private _CmdProcessorUdpListenerPort As Integer = 6959
        Public Property CmdProcessorUdpListenerPort As Integer
            Get
                Return _CmdProcessorUdpListenerPort
            End Get
            Set(value As Integer)
                If Me._CmdProcessorUdpListenerPort.Equals(value) = False Then
                    Me._CmdProcessorUdpListenerPort = value
                    Me.NotifyPropertyChanged(NameOf(Me.CmdProcessorUdpListenerPort))
                End If
            End Set
        End Property


        Private _CmdProcessorSerialPortEnabled As Boolean = False
        Public Property CmdProcessorSerialPortEnabled As Boolean
            Get
                Return _CmdProcessorSerialPortEnabled
            End Get
            Set(value As Boolean)
                If Me._CmdProcessorSerialPortEnabled.Equals(value) = False Then
                    Me._CmdProcessorSerialPortEnabled = value
                    Me.NotifyPropertyChanged(NameOf(Me.CmdProcessorSerialPortEnabled))
                End If
            End Set
        End Property

        Private _CmdProcessorSerialPort As String = "COM1"
        Public Property CmdProcessorSerialPort As String
            Get
                Return _CmdProcessorSerialPort
            End Get
            Set(value As String)
                If Me._CmdProcessorSerialPort Is Nothing OrElse Me._CmdProcessorSerialPort.Equals(value) = False Then
                    Me._CmdProcessorSerialPort = value
                    Me.NotifyPropertyChanged(NameOf(Me.CmdProcessorSerialPort))
                End If
            End Set
        End Property

        Private _ServiceHostHttpEnabled As Boolean = False

        Public Property ServiceHostHttpEnabled As Boolean

            Get
                Return _ServiceHostHttpEnabled
            End Get

            Set(value As Boolean)
                If Me._ServiceHostHttpEnabled.Equals(value) = False Then
                    Me._ServiceHostHttpEnabled = value
                    Me.NotifyPropertyChanged(NameOf(Me.ServiceHostHttpEnabled))
                End If
            End Set
        End Property

        Private _ServiceHostHttpPort As Integer = 9180

        Public Property ServiceHostHttpPort As Integer
            Get
                Return _ServiceHostHttpPort
            End Get
            Set(value As Integer)
                If _ServiceHostHttpPort.Equals(value) = False Then
                    _ServiceHostHttpPort = value
                    NotifyPropertyChanged(NameOf(ServiceHostHttpPort))
                    ' OpenAPIHttpSwaggerUrl is computed from the port, so its change is announced
                    ' too, for bindings that display it.
                    NotifyPropertyChanged(NameOf(OpenAPIHttpSwaggerUrl))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Starts as Nothing and stays so unless the file supplies a value. SaveProfile writes
        ''' whatever value it holds.
        ''' </summary>
        Private _EngineReference As String = Nothing

        Public Property EngineReference As String
            Get
                Return _EngineReference
            End Get
            Set(value As String)
                ' Any assignment while the current value is Nothing stores the new value and
                ' notifies, whatever that value is.
                If (Me._EngineReference Is Nothing AndAlso value IsNot Nothing) OrElse
           (Me._EngineReference Is Nothing OrElse Me._EngineReference.Equals(value) = False) Then

                    Me._EngineReference = value
                    Me.NotifyPropertyChanged(NameOf(Me.EngineReference))
                End If
            End Set
        End Property

        Private _RequireOpenApiReadKey As Boolean = True

        Public Property RequireOpenApiReadKey As Boolean
            Get
                Return _RequireOpenApiReadKey
            End Get

            Set(value As Boolean)
                If Me._RequireOpenApiReadKey.Equals(value) = False Then
                    Me._RequireOpenApiReadKey = value
                    Me.NotifyPropertyChanged(NameOf(Me.RequireOpenApiReadKey))
                    ' Requiring a read key forces a write key to be required too. Clearing it
                    ' leaves the write requirement unchanged. The nested set raises its own
                    ' notification only if the write flag actually changes.
                    If _RequireOpenApiReadKey Then
                        Me.RequireOpenApiWriteKey = True
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each instance generates its own key on construction. LoadProfile keeps it when the file
        ''' has no openApiReadKey, and SaveProfile then writes it to the file.
        ''' </summary>
        Private _OpenApiReadKey As String = NewApiKey()

        Public Property OpenApiReadKey As String
            Get
                Return _OpenApiReadKey
            End Get

            Set(value As String)
                If Me._OpenApiReadKey Is Nothing OrElse Me._OpenApiReadKey.Equals(value) = False Then
                    Me._OpenApiReadKey = value
                    NotifyPropertyChanged(NameOf(OpenApiReadKey))
                End If
            End Set

        End Property

        Private _RequireOpenApiWriteKey As Boolean = True

        Public Property RequireOpenApiWriteKey As Boolean
            Get
                Return _RequireOpenApiWriteKey
            End Get

            Set(value As Boolean)
                If Me._RequireOpenApiWriteKey.Equals(value) = False Then
                    Me._RequireOpenApiWriteKey = value
                    Me.NotifyPropertyChanged(NameOf(Me.RequireOpenApiWriteKey))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Generated by a separate NewApiKey call, independently of the read key.
        ''' </summary>
        Private _OpenApiWriteKey As String = NewApiKey()

        Public Property OpenApiWriteKey As String
            Get
                Return _OpenApiWriteKey
            End Get

            Set(value As String)
                If Me._OpenApiWriteKey Is Nothing OrElse Me._OpenApiWriteKey.Equals(value) = False Then
                    Me._OpenApiWriteKey = value
                    NotifyPropertyChanged(NameOf(Me.OpenApiWriteKey))
                End If
            End Set
        End Property

        Private _ShowAnywhereConnectionCount As Boolean

        Public Property ShowAnywhereConnectionCount As Boolean
            Get
                Return _ShowAnywhereConnectionCount
            End Get
            Set(value As Boolean)
                If Me._ShowAnywhereConnectionCount.Equals((value)) = False Then
                    Me._ShowAnywhereConnectionCount = value
                    NotifyPropertyChanged(NameOf(Me.ShowAnywhereConnectionCount))
                End If
            End Set
        End Property

        Public ReadOnly Property OpenAPIHttpSwaggerUrl As String
            Get
                ' The port is formatted with the invariant culture so it appears as plain digits,
                ' and the private field is read directly.
                Return $"http://localhost:{ModGeneral.ToInvariantString(Me._ServiceHostHttpPort)}/BrMyriadPlayout/v5/swagger/"
            End Get
        End Property

        Private _InfoUrlHttpService As String = "http://vendor.example/MV5PHTTP"

        Public ReadOnly Property InfoUrlHttpService As String
            Get
                Return _InfoUrlHttpService
            End Get
        End Property

        ''' <summary>
        ''' Two minutes here and ten seconds for ServerMessageTimeout are the values LoadProfile
        ''' keeps when the file omits these timeouts.
        ''' </summary>
        Private _SubscriberTimeout As TimeSpan = TimeSpan.FromMinutes(2)

        Public Property SubscriberTimeout As TimeSpan
            Get
                Return _SubscriberTimeout
            End Get
            Set(value As TimeSpan)
                If Me._SubscriberTimeout.Equals(value) = False Then
                    Me._SubscriberTimeout = value
                    Me.NotifyPropertyChanged(NameOf(Me.SubscriberTimeout))
                End If
            End Set
        End Property

        Private _ServerMessageTimeout As TimeSpan = TimeSpan.FromSeconds(10)

        Public Property ServerMessageTimeout As TimeSpan
            Get
                Return _ServerMessageTimeout
            End Get
            Set(value As TimeSpan)
                If Me._ServerMessageTimeout.Equals(value) = False Then
                    Me._ServerMessageTimeout = value
                    Me.NotifyPropertyChanged(NameOf(Me.ServerMessageTimeout))
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    ''' <summary>
    ''' The outer class stores these values in the registry rather than in the XML file.
    ''' </summary>
    Public Class UpdateSettings
        Implements INotifyPropertyChanged

        Public Const PLAYOUT5_UPDATE_LOCATION As String = "https://api.appcenter.ms/v0.1/public/sparkle/apps/YOUR-PLAYOUT5-APP-ID"
        Public Const SCHEDULE5_UPDATE_LOCATION As String = "https://api.appcenter.ms/v0.1/public/sparkle/apps/YOUR-SCHEDULE5-APP-ID"

        ''' <summary>
        ''' BRServers is 1, matching the registry default LoadProfile reads.
        ''' </summary>
        Private _UpdateSource As SoftwareUpdatesSourceEnum = SoftwareUpdatesSourceEnum.BRServers
        ''' <summary>Default update source location. Should be set by product-specific assembly code</summary>
        Public DefaultSourceLocation As String = PLAYOUT5_UPDATE_LOCATION

        Public Property UpdateSource As SoftwareUpdatesSourceEnum
            Get
                Return _UpdateSource
            End Get
            Set(ByVal value As SoftwareUpdatesSourceEnum)
                If _UpdateSource.Equals(value) = False Then
                    _UpdateSource = value
                    Me.NotifyPropertyChanged(NameOf(UpdateSource))
                End If
            End Set
        End Property

        Private _CustomSourceLocation As String

        ''' <summary>
        ''' An unset custom location reports DefaultSourceLocation, which the typed constructor may
        ''' have changed, so the default shows through until a value is assigned. LoadProfile always
        ''' assigns one, falling back to that default.
        ''' </summary>
        Public Property CustomSourceLocation As String
            Get
                Return If(_CustomSourceLocation, DefaultSourceLocation)
            End Get
            Set(ByVal value As String)
                If _CustomSourceLocation Is Nothing OrElse _CustomSourceLocation.Equals(value) = False Then
                    _CustomSourceLocation = value
                    Me.NotifyPropertyChanged(NameOf(CustomSourceLocation))
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    ''' <summary>
    ''' Has one setting, which defaults to False in both the field and LoadProfile.
    ''' </summary>
    Public Class LoggingSettings
        Implements INotifyPropertyChanged


        Private _LogGoPressesInDirectory As Boolean = False

        Public Property LogGoPressesInDirectory As Boolean
            Get
                Return _LogGoPressesInDirectory
            End Get
            Set(value As Boolean)
                If Me._LogGoPressesInDirectory.Equals(value) = False Then
                    Me._LogGoPressesInDirectory = value
                    Me.NotifyPropertyChanged(NameOf(Me.LogGoPressesInDirectory))
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each nested settings class has its own copy of this helper. It is Protected Friend, so other
    ''' code in the assembly can raise notifications on these objects.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class
