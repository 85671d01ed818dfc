' Holds the audio format and play-buffer settings, loaded from a per-profile Settings.xml and
' written back in the current format. A shared Current instance is created on first access, and
' every constructed instance loads Profile1 at once. LoadProfile reads the XML when it exists and
' re-saves files older than SETTINGS_VERSION. Otherwise it falls back to the SmoothStream3 and
' SmoothStream4 registry keys and saves the result as a new file. DebugMode is not per instance:
' it reads and writes the global ___BRDebug mode.
Imports System.IO
Imports System.Xml

Imports GaldeLio.Multimedia5
Imports GaldeLio.Common5

Namespace SmoothStream5
Public Class SmoothStreamSettings

  Public Enum SmoothStreamDebugMode
    Off = 0
    Normal = 5 'Catch errors, report
    Maximum = 10
  End Enum

  Private Shared _Current As SmoothStreamSettings
  Public Shared Property Current As SmoothStreamSettings
    Get
      ' First access builds the instance, whose constructor loads Profile1.
      If _Current Is Nothing Then
        _Current = New SmoothStreamSettings
      End If
      Return _Current
    End Get
    Private Set(value As SmoothStreamSettings)
      ' Equals is not overridden in this class, so this compares references.
      If _Current Is Nothing OrElse Not _Current.Equals(value) Then
        _Current = value
      End If
    End Set
  End Property

  Public Property SampleRate As AudioFormat.SamplerateEnum
    Get
      Return _SampleRate
    End Get
    Friend Set(value As AudioFormat.SamplerateEnum)
      _SampleRate = value
    End Set
  End Property
  Private _SampleRate As AudioFormat.SamplerateEnum = AudioFormat.SamplerateEnum.FQ_44_KHZ

  Public Property Channels As AudioFormat.ChannelsEnum
    Get
      Return _Channels
    End Get
    Friend Set(value As AudioFormat.ChannelsEnum)
      _Channels = value
    End Set
  End Property
  Private _Channels As AudioFormat.ChannelsEnum = AudioFormat.ChannelsEnum.Stereo

  Public Property PlayBufferLengthMS As Integer
    Get
      ' Loads Profile1 first if no profile has been loaded yet.
      If _Profilename = "" Then LoadDefaultProfile()
      Return _PlayBufferLengthMS
    End Get
    Friend Set(value As Integer)
      ' Clamped to at least 10 ms, so 5 is stored as 10.
      _PlayBufferLengthMS = Math.Max(10, value)
    End Set
  End Property
  Private _PlayBufferLengthMS As Integer = DEF_PLAY_BUFFER_LENGTH_MS

  Public Property TotalPlayBufferLengthMS As Integer
    Get
      If _Profilename = "" Then LoadDefaultProfile()
      Return _TotalPlayBufferLengthMS
    End Get
    Friend Set(value As Integer)
      ' Clamped to at least 20 ms; it is not checked against the individual buffer length.
      _TotalPlayBufferLengthMS = Math.Max(20, value)
    End Set
  End Property
  Private _TotalPlayBufferLengthMS As Integer = DEF_PLAY_TOTALBUFFER_LENGTH_MS

  Friend Const RECORDING_PREROLL_SECONDS As Single = 0.05
  Public Property RecordingLevelTriggerPreRoll As TimeSpan
    Get
      Return _RecordingLevelTriggerPreRoll
    End Get
    Set(value As TimeSpan)
      ' Not persisted here; the new value reaches the file only on the next SaveProfile.
      If Not _RecordingLevelTriggerPreRoll.Equals(value) Then
        _RecordingLevelTriggerPreRoll = value
      End If
    End Set
  End Property
  Private _RecordingLevelTriggerPreRoll As TimeSpan = TimeSpan.FromSeconds(0.05)

  Public Property DebugMode As SmoothStreamDebugMode
    Get
      ' Reads the global debug mode, so all instances share it. The enum values 0, 5 and 10 are
      ' cast directly to and from Common5.DebugMode.
      Return ___BRDebug.DebugMode
    End Get
    Set(value As SmoothStreamDebugMode)
      ' Off only sets the mode; any other level initialises the debug log first.
      If value <> SmoothStreamDebugMode.Off Then
        ___BRDebug.InitDebug("", Nothing, CType(value, Common5.DebugMode))
      End If
      ___BRDebug.DebugMode = CType(value, Common5.DebugMode)
    End Set
  End Property
#Region "Profile Properties"

  Private _Profilename As String = ""
  Private _SettingsFilename As String = ""

  ''' <summary>
  ''' Written as the root version attribute; a loaded file with a lower version is re-saved in the
  ''' current layout.
  ''' </summary>
  Const SETTINGS_VERSION As Single = 5.02

#End Region

#Region "Methods"

  Public Function LoadDefaultProfile() As Boolean
    Return LoadProfile("Profile1", False)
  End Function

  Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean
    EnterMethod2(Common5.DebugMode.Normal, $"{NameOf(profileName)}={profileName}, {NameOf(silentMode)}={silentMode}")
    ' Null or empty names fall back to Profile1.
    If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then profileName = "Profile1"

    Dim profileDirectory As String = GetLocalFilesDirectory(profileName) & "\SmoothStream v5"

    'Make sure the folder exists
    Try
      If Not Directory.Exists(profileDirectory) Then
        Directory.CreateDirectory(profileDirectory)
      End If
    Catch ex As Exception
      ' A failure is reported but loading carries on, and File.Exists then decides which path is
      ' taken.
      ReportError($"trying to create the folder '{profileDirectory}'", ex)
    End Try

    Dim filename As String = profileDirectory & "\Settings.xml"

    'For now just read settings that have a global scope
    _Profilename = profileName
    ' Both fields are set before reading, so a later SaveProfile targets this file even if the
    ' read fails.
    _SettingsFilename = filename

    If File.Exists(filename) Then

      Dim doc As XDocument = Nothing
      Try
        ' The share flags let other processes keep the file open for writing or deletion while it
        ' is read.
        Using fs = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
          doc = XDocument.Load(fs)
        End Using
      Catch ex As Exception
        ' A read or parse failure leaves doc Nothing, so every field keeps its current value and
        ' nothing is re-saved.
        ReportError($"reading the settings file '{filename}'", ex, silentMode)
      End Try

      'Now the XDoc file is loaded read the elements
      If doc IsNot Nothing Then

        'Default values dependent on app version / legacy input
        Dim recordingLevelTriggerPreRoll As TimeSpan = TimeSpan.FromSeconds(RECORDING_PREROLL_SECONDS)
        Dim version As Single = 0
        ' A missing version attribute gives Nothing and leaves version at 0, which forces the
        ' re-save below.
        Dim xmlVersion As String = doc.Root.@version
        If xmlVersion IsNot Nothing Then

          ' Val reads the leading number, so "5.01" gives 5.01 and non-numeric text gives 0.
          version = Val(xmlVersion)

          ' Exact Single match: only version 5.01 files stored the preroll as an xs:duration
          ' string, e.g. "PT0.05S" parses to 50 ms.
          If version < SETTINGS_VERSION AndAlso version.Equals(5.01F) Then
            'Settings version 5.01 - read the <recording><levelTriggerPreRoll> as string
            Dim preRollStringValue As String = ReadSettingFromXml(doc, "./recording/levelTriggerPreRoll", "")
            If preRollStringValue > "" AndAlso preRollStringValue.StartsWith("PT", StringComparison.InvariantCulture) Then
              Try
                recordingLevelTriggerPreRoll = XmlConvert.ToTimeSpan(preRollStringValue)
              Catch ex As Exception
                ' May not be correct format, just default then
              End Try
            End If
          End If
        End If

        _SampleRate = ReadSettingFromXml(doc, "./format/sampleRate", AudioFormat.SamplerateEnum.FQ_44_KHZ)
        _Channels = ReadSettingFromXml(doc, "./format/channels", AudioFormat.ChannelsEnum.Stereo)
        ' Buffer lengths get the same minimums as their setters, so a stored 5 loads as 10.
        _PlayBufferLengthMS = Math.Max(10, ReadSettingFromXml(doc, "./playBuffers/individualLengthMs", DEF_PLAY_BUFFER_LENGTH_MS))
        _TotalPlayBufferLengthMS = Math.Max(20, ReadSettingFromXml(doc, "./playBuffers/totalLengthMs", DEF_PLAY_TOTALBUFFER_LENGTH_MS))
        ' Negative preroll becomes zero; for 5.01 files the string parsed above is the value
        ' passed as the fallback.
        _RecordingLevelTriggerPreRoll = Max(ReadSettingFromXml(doc, "./recording/levelTriggerPreRoll", recordingLevelTriggerPreRoll), TimeSpan.FromSeconds(0))

        ' Older files, including those with no version, are rewritten at once in the current
        ' layout.
        If version < SETTINGS_VERSION Then
          'New version of settings file - write it out
          SaveProfile()
        End If
      End If

    Else
      'Must be a first time run, or use of a legacy settings file - try legacy
      Append("Loading legacy profile")
      ' ReadLegacySettings returns True in every case, so a first run always attempts to write a
      ' new Settings.xml.
      If ReadLegacySettings() Then
        SaveProfile()
      End If
    End If
    ExitMethod2()
    ' True is returned even when reading failed; failures only reach ReportError.
    Return True
  End Function

  Public Function SaveProfile() As Boolean
    EnterMethod()
    If _SettingsFilename = "" Then
      Dim msg As String = "No settings filename"
      ExitMethod(msg)
      Return False
    End If

    Try
      ' The root carries SETTINGS_VERSION so the next load skips the upgrade save; ToXElement
      ' builds the preroll element.
      Dim doc = <smoothStreamSettings version=<%= SETTINGS_VERSION %>>
                  <format>
                    <sampleRate><%= _SampleRate %></sampleRate>
                    <channels><%= _Channels %></channels>
                  </format>
                  <playBuffers>
                    <individualLengthMs><%= _PlayBufferLengthMS %></individualLengthMs>
                    <totalLengthMs><%= _TotalPlayBufferLengthMS %></totalLengthMs>
                  </playBuffers>
                  <recording>
                    <%= ToXElement(_RecordingLevelTriggerPreRoll, "levelTriggerPreRoll") %>
                  </recording>
                </smoothStreamSettings>

      doc.Save(_SettingsFilename)

      ExitMethod()
      Return True

    Catch ex As Exception
      ' Reported with the default silentMode, unlike the read errors in LoadProfile.
      ReportError($"saving the playout settings to '{_SettingsFilename}'", ex)
      Dim msg As String = "Failed"
      ExitMethod(msg)
      Return False
    End Try
  End Function

  Private Function ReadLegacySettings() As Boolean
    ' Each value is read from the SmoothStream3 key first, then the SmoothStream4 read takes that
    ' result as its default argument.
    _SampleRate = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM3_KEY, "SampleRate", DEFAULT_SAMPLERATE)
    _SampleRate = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM4_KEY, "SampleRate", _SampleRate)
    _Channels = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM3_KEY, "Channels", DEFAULT_NUM_CHANNELS)
    _Channels = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM4_KEY, "Channels", _Channels)
    ' Both reads are clamped to the same minimums as the setters.
    _PlayBufferLengthMS = Math.Max(10, BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM3_KEY, "PlayBufferLengthMS", DEF_PLAY_BUFFER_LENGTH_MS))
    _PlayBufferLengthMS = Math.Max(10, BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM4_KEY, "PlayBufferLengthMS", _PlayBufferLengthMS))
    _TotalPlayBufferLengthMS = Math.Max(20, BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM3_KEY, "TotalPlayBufferLengthMS", DEF_PLAY_TOTALBUFFER_LENGTH_MS))
    _TotalPlayBufferLengthMS = Math.Max(20, BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, APP_REG_SMOOTHSTREAM4_KEY, "TotalPlayBufferLengthMS", _TotalPlayBufferLengthMS))
    Return True
  End Function

#End Region

#Region "Initialisation"
  ''' <summary>
  ''' Every new instance reads the Profile1 settings file, or on first run creates it.
  ''' </summary>
  Public Sub New()
    LoadDefaultProfile()
  End Sub

#End Region

#Region "Conversion Methods"

#Region "Display Methods"

#Region "Conditional Methods"

#End Region

#Region "Unconditional Methods"

#End Region

#End Region

#Region "Storage Methods"

#End Region

#End Region

End Class 'SmoothStreamSettings

End Namespace 'GaldeLio.SmoothStream5
