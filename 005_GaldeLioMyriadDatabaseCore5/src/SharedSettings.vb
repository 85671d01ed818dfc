' Holds the settings shared by every profile on one machine: the data, cache and media folder
' layout, the SQL Server connection and one media-editing flag, kept as SharedSettings.xml in a
' per-profile local folder. LoadProfile picks that folder and reads the XML in its newer or older
' layout. When no file exists it can instead import registry values from the legacy install, and
' either way it then runs ValidateSettings, which checks the connection and server version and
' builds the folder tree through FileLocationsClass.ValidateDirectories. SaveProfile writes
' nothing until LoadProfile has set the settings file path. The rest supports WPF binding: change
' notifications, Prism commands that edit the settings, and a metrics dump.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports Prism.Commands
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Settings which are shared between all profiles on a single setup
''' </summary>
''' <remarks></remarks>
Public Class SharedSettings
  Implements INotifyPropertyChanged

#Region "INotify"

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Raises PropertyChanged with the given name on every call; callers in this outer class do not
  ''' always filter out unchanged values first.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

#End Region

#Region "Debug"

  ''' <summary>
  ''' Shared pass-through to ___BRDebug, so every instance reports the same debug state;
  ''' FillMetricsStatistics records its text form.
  ''' </summary>
  Public Shared ReadOnly Property DebugMode As DebugMode
    Get
      Return ___BRDebug.DebugMode
    End Get
  End Property

  Public Shared ReadOnly Property DebugEnabled As Boolean
    Get
      Return ___BRDebug.DebugEnabled
    End Get
  End Property

#End Region

#Region "Constants"

  ''' <summary>
  ''' base folder for this user's stuff in HKCU\Software\...
  ''' </summary>
  ''' <remarks>this could be obtained dynamically, but somehow it would feel quite inappropriate to do so</remarks>
  Public Shared ReadOnly SharedHkcuRegistryKeyBase As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v5"

#End Region

#Region "Public Access Functions"

  ''' <summary>
  ''' Location where Myriad stores its files
  ''' </summary>
  Public Property MyriadLocalFileDirectory As String
    Get
      ' Set only by LoadProfile, and only when a settings file was found and read, so a profile
      ' that came from the legacy import keeps the previous value (empty on a new instance).
      Return _MyriadLocalFileDirectory
    End Get
    Private Set(value As String)
      _MyriadLocalFileDirectory = value
    End Set
  End Property : Private _MyriadLocalFileDirectory As String = ""

  ''' <summary>
  ''' Name of profile
  ''' </summary>
  Public Property ProfileName As String
    Get
      Return _ProfileName
    End Get
    Private Set(value As String)
      ' Notifies on every assignment, even of the same value; LoadProfile assigns it twice when a
      ' file is read.
      _ProfileName = value
      NotifyPropertyChanged("ProfileName")
    End Set
  End Property : Private _ProfileName As String = ""

  ''' <summary>
  ''' a work in progress to remove hard-coded Me.FileLocations.Data, but it will probably mean that all medias would need to be co-located...
  ''' </summary>
  ''' <remarks></remarks>
  Public Property LocationId As Integer
    Get
      Return _LocationId
    End Get
    Set(value As Integer)
      ' Only a real change is stored and announced, so assigning the same id again raises no
      ' event.
      If _LocationId.Equals(value) = False Then
        _LocationId = value
        NotifyPropertyChanged("LocationId")
      End If
    End Set
  End Property : Private _LocationId As Integer

  ''' <summary>
  ''' Full path of SharedSettings.xml, filled in by LoadProfile once the profile folder exists;
  ''' SaveProfile refuses to write while it is still empty.
  ''' </summary>
  Private _SettingsFileName As String = ""

  ''' <summary>
  ''' Attempt to load this user's settings
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LoadProfile(profileName As String, allowLegacyImport As Boolean, reportingLevel As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
    Dim funcDebug As String = "ProfileName:" & profileName
    EnterMethod(funcDebug)

    ' Only the exact value SilentMode (0) counts as silent; any other flag combination lets errors
    ' be shown to the user.
    Dim silent As Boolean = reportingLevel = LoadProfileReportingLevelFlags.SilentMode
    ' An empty or Nothing name falls back to Profile1, so the same default profile is used
    ' whenever no name is given.
    If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then
      profileName = "Profile1"
    End If
    Me.ProfileName = profileName

    ' The per-profile local folder comes from the media engine helper; the settings file lives
    ' directly inside it.
    Dim newFileRoot As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName)

    'create the local folder if it doesn't exist
    Try
      ' A failure to create the folder ends the load with LocationError before any file or legacy
      ' lookup, leaving all settings untouched.
      If Directory.Exists(newFileRoot) = False Then
        funcDebug = "Creating " & newFileRoot
        Append(funcDebug)
        Directory.CreateDirectory(newFileRoot)
      End If
    Catch ex As Exception
      ReportError(String.Format("creating the file location '{0}'", newFileRoot), ex, silent)
      ExitMethod()
      Return LoadSettingsResultEnum.LocationError
    End Try

    'load the shared settings file
    _SettingsFileName = newFileRoot & "\SharedSettings.xml"
    ' The file is parsed only when it exists; otherwise control falls through to the legacy import
    ' section below.
    If File.Exists(_SettingsFileName) Then
      'load file
      Dim xmlSettings As XDocument
      Try
        ' Opened read-only but sharing read, write and delete, so another process holding the file
        ' open for writing does not block the load.
        Using RDR1 As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
          xmlSettings = XDocument.Load(RDR1)
        End Using
      Catch ex As Exception
        ' A file that cannot be read or parsed is treated as no settings found, and the legacy
        ' import is not tried in that case.
        ReportError("reading the settings from " & _SettingsFileName, ex, silent)
        ExitMethod()
        Return LoadSettingsResultEnum.NoSettingsFound
      End Try

      If xmlSettings IsNot Nothing Then
        Me.ProfileName = profileName
        Me.MyriadLocalFileDirectory = newFileRoot

        ' Element names are case-sensitive in LINQ to XML: lowercase fileLocations marks the newer
        ' layout and PascalCase FileLocations the older one. Descendants finds the element at any
        ' depth and the first match is taken.
        Dim xeFileLoc As XElement = xmlSettings.Root.Descendants(XName.Get("fileLocations", "")).FirstOrDefault
        Dim mediaBase As String = ""

        If xeFileLoc IsNot Nothing Then
          'v5 format file locations
          With Me.FileLocations
            .ProfileName = profileName
            ' Missing values fall back to the defaults given here, so a partial file still loads;
            ' CustomDirectoryName falls back to DirectorySQL.
            .Data = XmlFn.ReadSettingFromXml(xeFileLoc, "data", "")
            .LocalCache = XmlFn.ReadSettingFromXml(xeFileLoc, "localCache", "")
            .IsLocalCacheEnabled = XmlFn.ReadSettingFromXml(Of Boolean)(xeFileLoc, "isLocalCacheEnabled", False)
            .UseCustomDirectoryName = XmlFn.ReadSettingFromXml(Of Boolean)(xeFileLoc, "useCustomDirectoryName", False)
            .CustomDirectoryName = XmlFn.ReadSettingFromXml(xeFileLoc, "customDirectoryName", "DirectorySQL")
            Dim xeSqlSettings As XElement = xeFileLoc.Elements(XName.Get("sqlConnectionSettings", "")).FirstOrDefault
            ' The nested connection element is handed over whole, and is Nothing when the file has
            ' none.
            .SqlConnectionSettings.SetXml(xeSqlSettings)

            ' mediaBase is read only to be folded into AdditionalMediaLocations further down; it
            ' is not kept as a setting of its own.
            mediaBase = XmlFn.ReadSettingFromXml(xeFileLoc, "mediaBase", "")
            Dim amlist As ObservableCollection(Of FileLocationsClass.AdditionalMediaLocation) = .AdditionalMediaLocations
            ' The existing list instance is cleared and refilled rather than replaced, so no
            ' AdditionalMediaLocations change event is raised and bindings see item changes on the
            ' same collection.
            amlist.Clear()
            Dim additionalLocations As XElement() = xeFileLoc.Descendants(XName.Get("additionalMediaLocation", "")).ToArray
            If additionalLocations.Count Then
              ' Ranges are appended in file order; GetMediaItemBaseLocation takes the first range
              ' that contains an id, so this order decides which folder wins when ranges overlap.
              For Each value In additionalLocations
                Dim amlItem As New FileLocationsClass.AdditionalMediaLocation
                amlItem.StartMediaId = XmlFn.ReadSettingFromXml(Of Integer)(value, "startMediaId", 0)
                amlItem.EndMediaId = XmlFn.ReadSettingFromXml(Of Integer)(value, "endMediaId", 0)
                amlItem.Path = XmlFn.ReadSettingFromXml(value, "path", "")
                amlist.Add(amlItem)
              Next
            End If
            amlist = Nothing
          End With
        Else
          'the v4 format file locations
          xeFileLoc = xmlSettings.Root.Descendants(XName.Get("FileLocations", "")).FirstOrDefault
          If xeFileLoc IsNot Nothing Then
            With Me.FileLocations
              .ProfileName = profileName
              .Data = XmlFn.ReadSettingFromXml(xeFileLoc, "Data", "")
              .SqlConnectionSettings.ConnectionString = XmlFn.ReadSettingFromXml(xeFileLoc, "SqlServerConnect", "")
              .SqlConnectionSettings.ValidateConnectionString()
              mediaBase = XmlFn.ReadSettingFromXml(xeFileLoc, "MediaBase", "")
              Dim amlist As ObservableCollection(Of FileLocationsClass.AdditionalMediaLocation) = .AdditionalMediaLocations
              amlist.Clear()
              Dim additionalLocations As XElement() = xeFileLoc.Descendants(XName.Get("AdditionalMediaLocationStructure", "")).ToArray
              If additionalLocations.Count Then
                For Each value In additionalLocations
                  Dim amlItem As New FileLocationsClass.AdditionalMediaLocation
                  amlItem.StartMediaId = XmlFn.ReadSettingFromXml(Of Integer)(value, "StartMediaId", 0)
                  amlItem.EndMediaId = XmlFn.ReadSettingFromXml(Of Integer)(value, "EndMediaId", 0)
                  amlItem.Path = XmlFn.ReadSettingFromXml(value, "Path", "")
                  amlist.Add(amlItem)
                Next
              End If
              amlist = Nothing
            End With
          End If
        End If

        With FileLocations
          'if they have imported from another source that specifies a Media location then we need to save that as additional locations
          If (String.IsNullOrEmpty(mediaBase) = False And mediaBase.Equals(.Media, StringComparison.InvariantCultureIgnoreCase) = False) Then
            If .AdditionalMediaLocations.Count = 0 Then
              Dim ami As New FileLocationsClass.AdditionalMediaLocation(1, 99999999, mediaBase)
              .AdditionalMediaLocations.Add(ami)
            ElseIf .AdditionalMediaLocations.First.StartMediaId > 1 Then
              Dim ami As New FileLocationsClass.AdditionalMediaLocation(1, .AdditionalMediaLocations.First.StartMediaId - 1, mediaBase)
              .AdditionalMediaLocations.Insert(0, ami)
            End If
            SaveProfile()
          End If
        End With

        With Me.MediaEditing
          ' Read relative to the document root and defaulting to off when the element is missing.
          .EnableHindenburgFeatures = XmlFn.ReadSettingFromXml(Of Boolean)(xmlSettings, "./mediaEditing/enableHindenburgFeatures", False)
          ' Runs only when the flag is on and a media folder is known (Nothing compares as empty
          ' here); the external editor's HKCU key then receives the media folder and its Sessions
          ' subfolder, and a failure to create that subfolder is ignored before its path is
          ' written.
          If .EnableHindenburgFeatures AndAlso FileLocations.Media > "" Then
            'write into HKCU\Software\Hindenburg Systems\Hindenburg:
            'MediaLibrary=	FileLocations.Media
            'MediaEditsFolder=	FileLocations.Media\Sessions
            '(for MediaEditsFolder, we must create the subfolder if it doesn't exist, otherwise Hindenburg fails to export)
            BRRegistry.WriteString(BRRegistry.HiveConstants.HKEY_CURRENT_USER, "Software\Hindenburg Systems\Hindenburg", "MediaLibrary", FileLocations.Media, "")
            Dim sessionFolder As String = Path.Combine(FileLocations.Media, "Sessions")
            Try
              SharedMethods.CreateDirectory(sessionFolder, silent)
            Catch ex As Exception

            End Try
            BRRegistry.WriteString(BRRegistry.HiveConstants.HKEY_CURRENT_USER, "Software\Hindenburg Systems\Hindenburg", "MediaEditsFolder", sessionFolder, "")
          End If
        End With

        'don't save now - we will save later if we can read our settings
        'logic is that SaveProfile creates the file

        Dim ret As LoadSettingsResultEnum = ValidateSettings(reportingLevel)
        If ret <> LoadSettingsResultEnum.Success Then
          Select Case ret
            Case Else
              'LocationError
              'NOSETTINGS
          End Select
        End If
        ' The validation result is returned unchanged, so a file that reads fine can still give
        ' LocationError when the connection or folders fail.
        funcDebug = "result:" & ret.ToString
        ExitMethod(funcDebug)
        Return ret
      End If
    End If

    ''*******************************LEGACY IMPORT

    If allowLegacyImport = False Then
      ' Reached only when no settings file exists; with import disallowed the caller gets
      ' NoSettingsFound, while _SettingsFileName stays set for a later SaveProfile.
      funcDebug = "legacy import not allowed"
      ExitMethod(funcDebug)
      Return LoadSettingsResultEnum.NoSettingsFound
    End If

    ' A successful legacy read has already replaced FileLocations; validation then decides whether
    ' the import is written to disk.
    If LoadLegacyProfile(profileName) = True Then
      Dim setting As LoadSettingsResultEnum = ValidateSettings(reportingLevel) 'if this user doesn't exist, then set to default

      Select Case setting
        Case LoadSettingsResultEnum.Success
        Case LoadSettingsResultEnum.LegacyImported
        Case LoadSettingsResultEnum.NoSettingsFound
        Case LoadSettingsResultEnum.LocationError
        Case Else
      End Select

      'force save so that if a new file is being created, then it happens now
      If setting = LoadSettingsResultEnum.Success Then
        'then we have legacy imported
        setting = LoadSettingsResultEnum.LegacyImported
        ' Only a fully valid import is saved, which creates SharedSettings.xml and reports
        ' LegacyImported; an import that fails validation is returned as it is and not written, so
        ' the next load tries the legacy import again.
        SaveProfile()
      End If

      funcDebug = "result:" & setting.ToString
      ExitMethod(funcDebug)
      Return setting
    Else
      funcDebug = "not even legacy to import from "
      ExitMethod(funcDebug)
      Return LoadSettingsResultEnum.NoSettingsFound
    End If
  End Function

  ''' <summary>
  ''' Store this profile's file location settings in modsharedcommonm, and also write them all to XML
  ''' </summary>
  ''' <remarks></remarks>
  Public Function SaveProfile() As Boolean
    ' Depends on LoadProfile having set _SettingsFileName; before that it writes nothing and
    ' returns False.
    EnterMethod()

    If _SettingsFileName = "" Then Return False

    'load current or create new
    Dim xdoc As XDocument = Nothing
    ' The existing file is reloaded so that root elements other than fileLocations and
    ' mediaEditing survive the save; if it cannot be read, a fresh document with a sharedSettings
    ' root takes its place.
    If File.Exists(_SettingsFileName) Then
      Try
        Using RDR1 As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
          xdoc = XDocument.Load(RDR1)
        End Using
      Catch ex As Exception
      End Try
    End If

    If xdoc Is Nothing Then
      xdoc = New XDocument
      xdoc.Add(New XElement(XName.Get("sharedSettings", ""), ""))
    End If

    Dim rootElement As XElement = xdoc.Root

    With FileLocations
      ' The element is emptied and rebuilt from current values, always in the newer lowercase
      ' layout; an older PascalCase FileLocations element stays in the file, and LoadProfile
      ' prefers the lowercase one on the next read.
      Dim element As XElement = XmlFn.GetOrCreateElement(rootElement, "fileLocations")
      element.RemoveAll()
      element.Add(XmlFn.ToXElement(.Data, "data"))
      element.Add(XmlFn.ToXElement(.LocalCache, "localCache"))
      element.Add(XmlFn.ToXElement(.IsLocalCacheEnabled, "isLocalCacheEnabled"))

      element.Add(XmlFn.ToXElement(.UseCustomDirectoryName, "useCustomDirectoryName"))
      element.Add(XmlFn.ToXElement(.CustomDirectoryName, "customDirectoryName"))
      element.Add(.SqlConnectionSettings.GetXml())

      ' Ranges are written in current list order, which LoadProfile reads back in the same order.
      Dim combinedEl As New XElement(XName.Get("additionalMediaLocations", ""))
      combinedEl.Add(From amlItem As FileLocationsClass.AdditionalMediaLocation In .AdditionalMediaLocations
                     Select New XElement(XName.Get("additionalMediaLocation", ""),
                                         XmlFn.ToXElement(amlItem.StartMediaId, "startMediaId"),
                                         XmlFn.ToXElement(amlItem.EndMediaId, "endMediaId"),
                                         XmlFn.ToXElement(amlItem.Path, "path")))
      element.Add(combinedEl)

    End With

    With MediaEditing
      Dim element As XElement = XmlFn.GetOrCreateElement(rootElement, "mediaEditing")
      element.RemoveAll()
      element.Add(XmlFn.ToXElement(.EnableHindenburgFeatures, "enableHindenburgFeatures"))
    End With

    Try
      ' Saving the root element writes the whole document to the settings path; an error is
      ' reported non-silently and the method returns False.
      rootElement.Save(_SettingsFileName)
      Return True
    Catch ex As Exception
      ReportError(String.Format("saving the shared settings to '{0}'", _SettingsFileName), ex, False)
      ExitMethod("Failed")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Replacing the whole object, as LoadLegacyProfile does, raises a change here; edits inside it
  ''' are announced only by that object's own PropertyChanged.
  ''' </summary>
  Public Property FileLocations As FileLocationsClass
    Get
      Return _FileLocations
    End Get
    Set(value As FileLocationsClass)
      _FileLocations = value
      NotifyPropertyChanged("FileLocations")
    End Set
  End Property : Private _FileLocations As FileLocationsClass = New FileLocationsClass

  ''' <summary>
  ''' Holds one profile's folder layout. Most folders are computed on each read from Data, so
  ''' changing Data moves them all, and the Data setter announces every derived name. Media ids map
  ''' to folders through the ordered AdditionalMediaLocations ranges, with the Media folder as
  ''' fallback.
  ''' </summary>
  Public Class FileLocationsClass
    Implements INotifyPropertyChanged

#Region "Variables"
    ''' <summary>
    ''' Store the 'Profile1' etc name here
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ProfileName As String
      Get
        Return _ProfileName
      End Get
      Set(value As String)
        ' The Nothing check lets the first assignment through; after that only a change by ordinal
        ' comparison stores and notifies.
        If _ProfileName Is Nothing OrElse _ProfileName.Equals(value) = False Then
          _ProfileName = value
          NotifyPropertyChanged("ProfileName")
        End If
      End Set
    End Property : Private _ProfileName As String

    Public Property Data As String
      Get
        Return _Data
      End Get
      Set(value As String)
        ' Every derived path below is computed from _Data, so each of their names is raised here
        ' for bindings to refresh.
        If _Data Is Nothing OrElse _Data.Equals(value) = False Then
          _Data = value
          NotifyPropertyChanged("Data")
          NotifyPropertyChanged("Media")
          NotifyPropertyChanged("Users")
          NotifyPropertyChanged("Stations")
          NotifyPropertyChanged("AutoPlayer")
          NotifyPropertyChanged("Scripts")
          NotifyPropertyChanged("Logs")
          NotifyPropertyChanged("Reports")
          NotifyPropertyChanged("News")
          NotifyPropertyChanged("Travel")
          NotifyPropertyChanged("Social")
          NotifyPropertyChanged("Favourites")
        End If
      End Set
    End Property : Private _Data As String

    Public Property UseCustomDirectoryName As Boolean
      Get
        Return _UseCustomDirectoryName
      End Get
      Set(value As Boolean)
        If _UseCustomDirectoryName.Equals(value) = False Then
          _UseCustomDirectoryName = value
          NotifyPropertyChanged("UseCustomDirectoryName")
        End If
      End Set
    End Property : Private _UseCustomDirectoryName As Boolean

    Public Property CustomDirectoryName As String
      Get
        Return _CustomDirectoryName
      End Get
      Set(value As String)
        If _CustomDirectoryName Is Nothing OrElse _CustomDirectoryName.Equals(value) = False Then
          _CustomDirectoryName = value
          NotifyPropertyChanged("CustomDirectoryName")
        End If
      End Set
    End Property : Private _CustomDirectoryName As String = "DirectorySQL"

    Public Property LocalCache As String
      Get
        Return _LocalCache
      End Get
      Set(value As String)
        If _LocalCache Is Nothing OrElse _LocalCache.Equals(value) = False Then
          _LocalCache = value
          NotifyPropertyChanged("LocalCache")
        End If
      End Set
    End Property : Private _LocalCache As String = ""

    Public Property IsLocalCacheEnabled As Boolean
      Get
        Return _IsLocalCacheEnabled
      End Get
      Set(value As Boolean)
        If _IsLocalCacheEnabled.Equals(value) = False Then
          _IsLocalCacheEnabled = value
          NotifyPropertyChanged("IsLocalCacheEnabled")
        End If
      End Set
    End Property : Private _IsLocalCacheEnabled As Boolean

#End Region

    Public ReadOnly Property AutoPlayer() As String
      Get
        ' Same pattern for every derived folder: empty unless Data is non-empty (Nothing counts as
        ' empty in a VB string comparison), and one trailing backslash is trimmed before the
        ' subfolder is added, so D:\Data\ and D:\Data both give D:\Data\AutoPlayer. A Data of a
        ' single backslash is kept as it is.
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\AutoPlayer"
        Else
          Return ""
        End If
      End Get
    End Property

    Public ReadOnly Property Scripts() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Scripts"
        Else
          Return ""
        End If
      End Get
    End Property

    Public ReadOnly Property Social() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Social"
        Else
          Return ""
        End If
      End Get
    End Property

    Public ReadOnly Property Logs() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Logs"
        Else
          Return ""
        End If
      End Get
    End Property

    ''' <summary>
    ''' Named subfolders of Logs; any enum value outside the three listed gives Logs itself. With an
    ''' empty Logs, Path.Combine returns just the subfolder name, a relative path.
    ''' </summary>
    Public Function GetLogPath(logPathType As LogPathTypeEnum) As String
      Select Case logPathType
        Case LogPathTypeEnum.MediaAutoImporter5
          Return Path.Combine(Logs, "MediaAutoImporter5")
        Case LogPathTypeEnum.OCP5
          Return Path.Combine(Logs, "OCP5")
        Case LogPathTypeEnum.RES5
          Return Path.Combine(Logs, "RES5")
        Case Else
          'root
          Return Logs
      End Select
    End Function

    Public Enum LogPathTypeEnum
      MediaAutoImporter5
      OCP5
      RES5
    End Enum

    Public ReadOnly Property Reports() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Reports"
        Else
          Return ""
        End If
      End Get
    End Property

    ''' <summary>
    ''' For each type of connection that Myriad requires, then work out what the format should be
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SqlConnectionSettings As New SqlConnectionSettings

    Public ReadOnly Property News() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\News"
        Else
          Return ""
        End If
      End Get
    End Property

    Public ReadOnly Property Travel() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Travel"
        Else
          Return ""
        End If
      End Get
    End Property

    ''' <summary>
    ''' User settings
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Users() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Users"
        Else
          Return ""
        End If
      End Get
    End Property

    Public ReadOnly Property Stations() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Stations"
        Else
          Return ""
        End If
      End Get
    End Property

    Public ReadOnly Property Favourites() As String
      Get
        If _Data > "" Then
          Dim s As String = _Data
          If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
          Return s & "\Favourites"
        Else
          Return ""
        End If
      End Get
    End Property

    Public ReadOnly Property Media() As String
      Get
        Try
          ' Unlike the other folders, Media also requires Data to be a rooted path, so a relative
          ' Data gives an empty Media, and any exception from the path check gives empty as well.
          If _Data > "" AndAlso System.IO.Path.IsPathRooted(_Data) Then
            Dim s As String = _Data
            If s.Length > 1 AndAlso s.EndsWith("\") Then s = s.Remove(s.Length - 1)
            Return s & "\Media"
          Else
            Return ""
          End If
        Catch ex As Exception
          Return ""
        End Try
      End Get
    End Property

    Public Function GetMediaItemPreviewPath(mediaId As Integer) As String
      ' Previews under whichever folder the id maps to; ValidateDirectories creates a Previews
      ' subfolder in Media and in every additional location.
      Return Path.Combine(GetMediaItemBaseLocation(mediaId, DataLocations.LocationTypeEnum.Media), "Previews")
    End Function

    ''' <summary>the standard location and additional locations</summary>
    ''' <remarks>This list MUST be kept in order for the path lookup tables to work!</remarks>
    Private _AdditionalMediaLocations As New ObservableCollection(Of FileLocationsClass.AdditionalMediaLocation)
    ''' <summary>
    ''' Alternative locations for medias, which must be loaded when Myriad starts
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AdditionalMediaLocations As ObservableCollection(Of FileLocationsClass.AdditionalMediaLocation)
      Get
        Return _AdditionalMediaLocations
      End Get
      Set(value As ObservableCollection(Of FileLocationsClass.AdditionalMediaLocation))
        ' A new collection object is stored and announced only when it is a different instance
        ' (reference equality); AddAlternateMediaLocation relies on this to publish a re-sorted
        ' copy.
        If _AdditionalMediaLocations Is Nothing OrElse _AdditionalMediaLocations.Equals(value) = False Then
          _AdditionalMediaLocations = value
          NotifyPropertyChanged("AdditionalMediaLocations")
        End If
      End Set
    End Property

    ''' <summary>
    ''' One inclusive range of media ids, StartMediaId to EndMediaId, stored under Path.
    ''' </summary>
    Public Class AdditionalMediaLocation
      Implements INotifyPropertyChanged

      Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

      Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
      End Sub

      Public Property StartMediaId As Integer
        Get
          Return _StartMediaId
        End Get
        Set(value As Integer)
          If _StartMediaId.Equals(value) = False Then
            _StartMediaId = value
            NotifyPropertyChanged("StartMediaId")
          End If
        End Set
      End Property : Private _StartMediaId As Integer

      Public Property EndMediaId As Integer
        Get
          Return _EndMediaId
        End Get
        Set(value As Integer)
          If _EndMediaId.Equals(value) = False Then
            _EndMediaId = value
            NotifyPropertyChanged("EndMediaId")
          End If
        End Set
      End Property : Private _EndMediaId As Integer

      Public Property Path As String
        Get
          Return _Path
        End Get
        Set(value As String)
          If _Path Is Nothing OrElse _Path.Equals(value) = False Then
            _Path = value
            NotifyPropertyChanged("Path")
          End If
        End Set
      End Property : Private _Path As String

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Fields are set directly, so building an item raises no change events.
      ''' </summary>
      Public Sub New(startId As Integer, endId As Integer, path As String)
        _StartMediaId = startId
        _EndMediaId = endId
        _Path = path
      End Sub
    End Class

    ''' <summary>
    ''' Local cache root for this profile, LocalCache\ProfileName, or Nothing when no cache folder
    ''' is set.
    ''' </summary>
    Public Function GetLocalPathWithProfile() As String
      If String.IsNullOrWhiteSpace(_LocalCache) Then Return Nothing
      Return Path.Combine(_LocalCache, _ProfileName)
    End Function

    ''' <summary>
    ''' Negative ids always resolve to Media. For Media, the first range in list order whose
    ''' inclusive bounds hold the id wins: with ranges 1 to 1000 at X and 1001 to 99999999 at Y, id
    ''' 1500 gives Y, and id 0 matches nothing and gives Media. Local gives
    ''' LocalCache\ProfileName\Media only when caching is enabled and a folder is set; other types
    ''' give Nothing.
    ''' </summary>
    Public Function GetMediaItemBaseLocation(mediaId As Integer, locationType As DataLocations.LocationTypeEnum) As String
      If mediaId < 0 Then Return Media

      Select Case locationType
        Case DataLocations.LocationTypeEnum.Media
          Dim value As String = (From item As FileLocationsClass.AdditionalMediaLocation In _AdditionalMediaLocations Where mediaId >= item.StartMediaId And mediaId <= item.EndMediaId Select item.Path).FirstOrDefault
          If value Is Nothing Then
            Return Media
          Else
            Return value
          End If
        Case DataLocations.LocationTypeEnum.Local
          If IsLocalCacheEnabled = False Then Return Nothing
          If String.IsNullOrWhiteSpace(LocalCache) Then Return Nothing
          Return Path.Combine(GetLocalPathWithProfile, "Media")
        Case Else
          Return Nothing
      End Select
    End Function

#Region "Validation"

    ''' <summary>
    ''' Creates the folder tree in a fixed order: Data, the optional cache, the Data subfolders, the
    ''' Media tree, then each additional location. The first CreateDirectory that returns False ends
    ''' it with LocationError, and folders already made stay; any exception also becomes
    ''' LocationError, and ExitMethod2 runs on every path through Finally.
    ''' </summary>
    Public Function ValidateDirectories(fullySilentMode As Boolean) As LoadSettingsResultEnum
      Const funcDebug As DebugMode = DebugMode.Normal
      EnterMethod2(funcDebug)

      Try
        'note that the Myriad folder structure shouldn't be altered - but we can have an alternative (Hellium) media location.
        '"Not Myriad" is in the ValidateMyriadFolders function
        If SharedMethods.CreateDirectory(Data, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError

        If IsLocalCacheEnabled AndAlso LocalCache > "" Then
          If SharedMethods.CreateDirectory(LocalCache, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        End If

        Dim sFunc As String = "Checking secondary folders"
        Append(sFunc)

        If SharedMethods.CreateDirectory(Users, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Path.Combine(Users, "_Template"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Stations, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(AutoPlayer, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Favourites, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Scripts, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Logs, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Logs & "\Main", fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Logs & "\Adverts", fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(News, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Path.Combine(News, "CmsApp"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Travel, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Reports, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Social, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError

        'this is the same directory for stores as in Myriad4
        If SharedMethods.CreateDirectory(Media, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Path.Combine(Media, "PeakFiles"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Path.Combine(Media, "Thumbs"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Path.Combine(Media, "Recycle"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        If SharedMethods.CreateDirectory(Path.Combine(Media, "Previews"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError

        For Each aml As FileLocationsClass.AdditionalMediaLocation In AdditionalMediaLocations
          Dim location = aml.Path
          ' A trailing backslash is added to non-empty paths before creation; an empty path stays
          ' empty and is passed on as it is.
          If location > "" AndAlso location.EndsWith("\") = False Then location &= "\"
          If SharedMethods.CreateDirectory(location, fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
          If SharedMethods.CreateDirectory(Path.Combine(location, "PeakFiles"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
          If SharedMethods.CreateDirectory(Path.Combine(location, "Thumbs"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
          If SharedMethods.CreateDirectory(Path.Combine(location, "Recycle"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
          If SharedMethods.CreateDirectory(Path.Combine(location, "Previews"), fullySilentMode) = False Then Return LoadSettingsResultEnum.LocationError
        Next

        Return LoadSettingsResultEnum.Success
      Catch ex As Exception
        Return LoadSettingsResultEnum.LocationError
      Finally
        ExitMethod2(funcDebug)
      End Try
    End Function


    ''' <summary>
    ''' actual path (must already be expanded)
    ''' but handles %MyriadData% etc
    ''' </summary>
    ''' <param name="expandedPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExpandPathVariables(expandedPath As String) As String
      ' Blank or Nothing input gives an empty string. Each token is replaced wherever it occurs,
      ' ignoring case, in the order listed: %myriadlogs%\Main with Data D:\Data becomes
      ' D:\Data\Logs\Main. %MyriadMedia% becomes empty when Data is not rooted.
      If String.IsNullOrWhiteSpace(expandedPath) Then Return ""

      expandedPath = Replace(expandedPath, "%MyriadData%", Me.Data, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadMedia%", Me.Media, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadUsers%", Me.Users, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadStations%", Me.Stations, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadAutoPlayer%", Me.AutoPlayer, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadScripts%", Me.Scripts, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadLogs%", Me.Logs, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadReports%", Me.Reports, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadNews%", Me.News, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadTravel%", Me.Travel, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadSocial%", Me.Social, 1, , vbTextCompare)
      expandedPath = Replace(expandedPath, "%MyriadFavourites%", Me.Favourites, 1, , vbTextCompare)
      Return expandedPath
    End Function


#End Region

#Region "INotify"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Run by TestSqlServerConnectionCommand. Setting IsTestingSqlServerConnection first disables
  ''' both connection commands until Finally clears it; exceptions are swallowed, and only a
  ''' successful test shows a message here.
  ''' </summary>
  Private Async Sub TestSqlServerConnectionAsync()
    Try
      IsTestingSqlServerConnection = True
      If Await FileLocations.SqlConnectionSettings.TestServerConnectionAsync(10, False) Then
        MessageBox.Show("The connection to the SQL Server was tested successfully", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
      End If
    Catch ex As Exception
    Finally
      IsTestingSqlServerConnection = False
    End Try
  End Sub

#End Region

#Region "Migration"

  ''' <summary>
  ''' Reads the legacy Data folder and the first audiowall location from HKLM as (Data,
  ''' AudioLocation1), with missing values read as empty. When KeyExists returns zero or more for
  ''' the FileLocations key, nothing is read and Nothing is returned.
  ''' </summary>
  Public Function GetLegacyMyriadDataLocation(legacyProfileName As String) As Tuple(Of String, String)
    'from registry, read in HKLM SOFTWARE\PrinoVik\Myriad v3\Profiles\Profile1\FileLocations
    Dim userFileLocationKey As String = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & legacyProfileName & "\FileLocations"
    If BRRegistry.KeyExists(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, userFileLocationKey) >= 0 Then
      Return Nothing
    End If

    Dim dataLoc As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, userFileLocationKey, "Data", "")
    Dim audiowallProfileKey As String = "SOFTWARE\PrinoVik\Audiowall\Profiles\" & legacyProfileName
    Dim audioLocation1 As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, audiowallProfileKey, "AudioLocation1", "")

    Return New Tuple(Of String, String)(dataLoc, audioLocation1)
  End Function

  ''' <summary>
  ''' attempt to migrate the old profile settings to this profile
  ''' </summary>
  ''' <returns>true if imported something</returns>
  ''' <remarks></remarks>
  Public Function LoadLegacyProfile(legacyProfileName As String) As Boolean
    ' An empty name imports nothing. Settings are built in a fresh FileLocationsClass and assigned
    ' to FileLocations only at the end, so an early return leaves the current settings untouched.
    If legacyProfileName = "" Then Return False

    'test if profile actually exists by finding its key in the HKLM registry hive
    Dim result As New FileLocationsClass
    With result
      .ProfileName = legacyProfileName

      'from registry, read in HKLM SOFTWARE\PrinoVik\Myriad v3\Profiles\Profile1\FileLocations
      Dim userFileLocationKey As String = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & legacyProfileName & "\FileLocations"
      ' Same KeyExists test as GetLegacyMyriadDataLocation, so past this point that function
      ' returns a tuple rather than Nothing.
      If BRRegistry.KeyExists(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, userFileLocationKey) >= 0 Then
        Return False
      End If

      ' Data must be set before the loop below, because each audio location is compared with the
      ' Media folder derived from it.
      .Data = GetLegacyMyriadDataLocation(legacyProfileName).Item1

      Dim SQLServerConnect As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, userFileLocationKey & "\SQLConnection", "AdvancedSettingsString", "")
      If SQLServerConnect > "" Then
        ' A non-empty legacy connection string is sanitised and validated; an empty one leaves the
        ' new object's default connection settings.
        .SqlConnectionSettings.ConnectionString = DatabaseFn.SanitiseConnectionString(SQLServerConnect)
        .SqlConnectionSettings.ValidateConnectionString()
      End If

      'read in HKLM SOFTWARE\PrinoVik\Audiowall\Profiles\Profile1\AudioLocation1 to AudioLocation11
      Dim audiowallProfileKey As String = "SOFTWARE\PrinoVik\Audiowall\Profiles\" & legacyProfileName
      .AdditionalMediaLocations.Clear()
      ' Each of the eleven legacy audio locations serves a block of 1000 ids, so location 3 covers
      ' 2001 to 3000, and the eleventh runs from 10001 to 99999999. Empty locations and those
      ' equal to Media (case-sensitive here) are skipped. A location with the same path, ignoring
      ' case, as the previous range and starting right after it extends that range: locations 2
      ' and 3 on one path give a single range 1001 to 3000.
      For i As Integer = 1 To 11
        Dim alternateAudioLocation As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, audiowallProfileKey, "AudioLocation" & ModGeneral.ToInvariantString(i), "")
        If alternateAudioLocation > "" And .Media.Equals(alternateAudioLocation) = False Then
          Dim startId As Integer = (i - 1) * 1000 + 1
          Dim endId As Integer = i * 1000
          If i >= 11 Then
            'on last one NEVER reset it (v3 logic)
            endId = 99999999
          End If

          If .AdditionalMediaLocations.Count > 0 AndAlso .AdditionalMediaLocations.Last.EndMediaId = startId - 1 AndAlso .AdditionalMediaLocations.Last.Path.Equals(alternateAudioLocation, StringComparison.InvariantCultureIgnoreCase) Then
            .AdditionalMediaLocations.Last.EndMediaId = endId   'extend the previous range
          Else
            Dim alm As New FileLocationsClass.AdditionalMediaLocation(startId, endId, alternateAudioLocation)
            .AdditionalMediaLocations.Add(alm)
          End If
        End If
      Next

    End With

    ' Replacing the whole object raises a FileLocations change; the cache and custom-name settings
    ' of the previous object are not carried over.
    FileLocations = result

    Return True
  End Function

#End Region

#Region "Settings Validation"

  ''' <summary>
  ''' ReportMissingLocations is a separate bit, so BasicErrors alone shows no missing-location
  ''' prompts while AllErrors does; only SilentMode is treated as silent.
  ''' </summary>
  Public Enum LoadProfileReportingLevelFlags
    SilentMode = 0
    BasicErrors = 1
    ReportMissingLocations = 1 << 1
    AllErrors = 65535
  End Enum

  ''' <summary>
  ''' Success and LegacyImported are negative and NoSettingsFound is zero, so a default-valued
  ''' result reads as no settings found.
  ''' </summary>
  Public Enum LoadSettingsResultEnum
    LegacyImported = -2
    Success = -1
    NoSettingsFound = 0
    LocationError = 1
  End Enum

  ''' <summary>
  ''' Checks in a fixed order and stops at the first failure with LocationError: Data set,
  ''' connection settings valid, a live connection test, server version, Data folder present or
  ''' created, custom directory name, the block file, then the folder tree. Prompts appear only when
  ''' the ReportMissingLocations bit is set, and some also need non-silent mode.
  ''' </summary>
  Public Function ValidateSettings(reportingLevel As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
    EnterMethod()

    Dim sFunc As String = "Checking File Locations"
    Append(sFunc)

    Dim silent As Boolean = reportingLevel = LoadProfileReportingLevelFlags.SilentMode
    With Me.FileLocations
      'check that key directories exist
      Dim info As String = "Data Location:" & .Data
      Append(info)

      ' A bit test, so any combination that includes ReportMissingLocations, such as AllErrors,
      ' turns on the prompts.
      Dim reportMissingLocations As Boolean = (reportingLevel And LoadProfileReportingLevelFlags.ReportMissingLocations) <> 0

      'data must be set
      If .Data = "" Then
        If reportMissingLocations Then
          MessageBox.Show("You need to select the location to store the Myriad Data files", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        ReportError("checking the settings, and the Data FileLocation is not set", Nothing, True)
        ExitMethod()
        Return LoadSettingsResultEnum.LocationError
      ' One trailing backslash is trimmed from Data itself (D:\Data\ becomes D:\Data), which
      ' through the Data setter raises every derived-path change.
      ElseIf .Data.Length > 1 AndAlso .Data.EndsWith("\") Then
        .Data = .Data.Remove(.Data.Length - 1)
      End If

      info = "Checking SQLServerConnect:" & .SqlConnectionSettings.Description
      Append(info)

      If .SqlConnectionSettings.CheckSettingsValid(silent) = False Then
        If reportMissingLocations Then
          MessageBox.Show("You need to configure the SQL Server Connection", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        ReportError("checking the settings, and the SQL Server Connection is not set", Nothing, True)
        ExitMethod()
        Return LoadSettingsResultEnum.LocationError
      ' The live test gets 10 and the silent flag; a failed test ends validation before the
      ' version check.
      ElseIf .SqlConnectionSettings.TestServerConnection(10, silent) = False Then
        If silent = False And reportMissingLocations Then
          MessageBox.Show(String.Format("Myriad could not connect to your SQL Server ('{0}')", .SqlConnectionSettings.Description), ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        ReportError("checking the settings, and the SQL Server Connection is not set", Nothing, True)
        ExitMethod()
        Return LoadSettingsResultEnum.LocationError
      Else
        'the SQL Server Connection String is valid - can test stuff now
        'check version number - no need to throw an error here if not immediately successful - this error will be caught later
        Try
          ' Errors in this version probe are swallowed by the empty Catch, so the later checks
          ' still run; the only failures here are a connection returned as Nothing or a major
          ' version below 11. For example 10.50.1600.1 has major 10 and is rejected, while
          ' 15.0.2000.5 passes.
          Using connection As SqlClient.SqlConnection = .SqlConnectionSettings.GetServerConnection(False, silent)
            If connection Is Nothing Then
              ReportError("checking the settings, failed to get connection to SQL Server Connection", Nothing, True)
              ExitMethod()
              Return LoadSettingsResultEnum.LocationError
            End If

            Using command As New SqlClient.SqlCommand("SELECT SERVERPROPERTY('ProductVersion')", connection)
              Dim value = command.ExecuteScalar

              ' ExecuteScalar returns Object, so this comparison is late-bound; a non-empty result
              ' is parsed with Version, and a parse failure lands in the empty Catch.
              If value > "" Then
                Dim v As New Version(CStr(value))
                If v IsNot Nothing Then
                  If v.Major < 11 Then '2012 and higher only supported 
                    If silent = False AndAlso reportMissingLocations Then
                      MessageBox.Show(String.Format("Myriad requires SQL Server 2012 or higher (v11.0.x.x), and you are currently using an older version - reported as v{0}", value) &
                                      vbNewLine & vbNewLine &
                                      "Please contact Technical Support for advice on upgrading to a newer version of Microsoft SQL Server", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                    ReportError("sql version too old - " & value, Nothing, True)
                    ExitMethod()
                    Return LoadSettingsResultEnum.LocationError
                  End If
                End If
              End If
            End Using
          End Using
        Catch ex As Exception
        End Try

        ' A missing Data folder fails at once in silent mode; otherwise the user is asked on the
        ' UI thread through the dispatcher, with a temporary topmost window as owner so the
        ' question appears above other windows.
        If Directory.Exists(.Data) = False Then
          If silent Then
            Dim test1 As String = "Data location does not exist"
            ExitMethod(test1)
            Return LoadSettingsResultEnum.LocationError
          End If

          Dim result As Boolean = Application.Current.Dispatcher.Invoke(Function()
                                                                          'one time, one simple question. No storing of the answer.
                                                                          Dim ownWindow As New Window With {
                                                                            .Topmost = True
                                                                          }
                                                                          Dim answer As MessageBoxResult = MessageBox.Show(ownWindow, String.Format("The folder '{0}' does not exist, would you like it to be created?", .Data), "Checking Settings", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)
                                                                          ownWindow.Close()
                                                                          If answer = MessageBoxResult.No Then
                                                                            Dim test1 As String = "User declined creating folder"
                                                                            ExitMethod(test1)
                                                                            Return False
                                                                          End If
                                                                          Return True
                                                                        End Function)
          ' Declining ends validation with LocationError; a creation failure is reported
          ' non-silently whatever the reporting level.
          If result = False Then
            Return LoadSettingsResultEnum.LocationError
          End If

          Try
            Directory.CreateDirectory(.Data)
          Catch ex As Exception
            ReportError(String.Format("creating the folder '{0}'", .Data), ex, False)
            Return LoadSettingsResultEnum.LocationError
          End Try
        End If

        ' A custom directory name is required only when UseCustomDirectoryName is on; otherwise a
        ' blank name is reset to DirectorySQL.
        If .UseCustomDirectoryName AndAlso String.IsNullOrWhiteSpace(.CustomDirectoryName) Then
          If reportMissingLocations Then
            MessageBox.Show("You need to enter the name for the custom User Security Database", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
          End If
          ReportError("checking the settings, and custom User Security Database is not set", Nothing, True)
          ExitMethod()
          Return LoadSettingsResultEnum.LocationError
        Else
          If String.IsNullOrWhiteSpace(.CustomDirectoryName) Then .CustomDirectoryName = "DirectorySQL"

          ' A PreventMyriadV5.txt file in Data blocks use of that folder. Its text, or a default
          ' message when it is empty, is shown only when not silent and prompts are enabled, and
          ' errors reading it are ignored.
          Dim testName As String = .Data & "\PreventMyriadV5.txt"
          If File.Exists(testName) Then
            If silent = False AndAlso reportMissingLocations Then
              Try
                Dim errorContents As String = File.ReadAllText(testName)
                If errorContents = "" Then errorContents = String.Format("Your system administrator has prevented Myriad v5 from being able to read data in '{0}'", .Data)
                MessageBox.Show(errorContents, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
              Catch ex As Exception
              End Try
            End If
            ReportError("prevented by PreventMyriadv5.txt file from using " & .Data, Nothing, True)
            ExitMethod()
            Return LoadSettingsResultEnum.LocationError
          End If

          sFunc = "Checking secondary folders"
          Append(sFunc)

          ' The folder tree comes last, after all connection and version checks have passed, and
          ' its result is returned as it is.
          Dim result As LoadSettingsResultEnum = .ValidateDirectories(silent)
          Select Case result
            Case LoadSettingsResultEnum.Success
              sFunc = "Success"
              ExitMethod(sFunc)
              Return result
            Case Else
              'error on something
              Return result
          End Select
        End If
      End If
    End With
  End Function

#End Region

#Region "Media Editing"

  ''' <summary>
  ''' One instance for the object's lifetime; LoadProfile and SaveProfile read and write its flag
  ''' under the mediaEditing element.
  ''' </summary>
  Public ReadOnly Property MediaEditing As New SharedMediaEditingSettings

  Public Class SharedMediaEditingSettings
    Implements INotifyPropertyChanged

    Public Property EnableHindenburgFeatures As Boolean
      Get
        Return _EnableHindenburgFeatures
      End Get
      Set(value As Boolean)
        If _EnableHindenburgFeatures.Equals(value) = False Then
          _EnableHindenburgFeatures = value
          NotifyPropertyChanged("EnableHindenburgFeatures")
        End If
      End Set
    End Property : Private _EnableHindenburgFeatures As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

  End Class

#End Region

#Region "UI Commands"

  ''' <summary>
  ''' Receives the element passed from the view and hands it to SqlConnectionSettingsWindow.Show;
  ''' disabled while a connection test runs.
  ''' </summary>
  Public ReadOnly Property SelectSqlServerConnectionCommand As New DelegateCommand(Of FrameworkElement)(AddressOf SelectSqlServerConnection, AddressOf CanAffectSqlServerConnection)

  Private Function CanAffectSqlServerConnection(arg As FrameworkElement) As Boolean
    Return IsTestingSqlServerConnection = False
  End Function

  Private Sub SelectSqlServerConnection(sender As FrameworkElement)
    SqlConnectionSettingsWindow.Show(sender, FileLocations.SqlConnectionSettings)
  End Sub


  ''' <summary>
  ''' Same guard as the select command, so neither can start while a test is in progress.
  ''' </summary>
  Public ReadOnly Property TestSqlServerConnectionCommand As New DelegateCommand(AddressOf TestSqlServerConnectionAsync, AddressOf CanTestSqlServerConnection)

  Private Function CanTestSqlServerConnection() As Boolean
    Return IsTestingSqlServerConnection = False
  End Function

  ''' <summary>
  ''' Used to test that connection needn't be available while we try to connect (nor throw innapropriate errors at the user)
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="isTesting"></param>
  ''' <remarks></remarks>
  Public Event TestingSqlServerConnection(sender As SharedSettings, isTesting As Boolean)

  ''' <summary>
  ''' A change re-queries CanExecute on both connection commands, raises TestingSqlServerConnection
  ''' with the new value, then PropertyChanged; an unchanged value fires nothing.
  ''' </summary>
  Public Property IsTestingSqlServerConnection As Boolean
    Get
      Return _IsTestingSqlServerConnection
    End Get
    Set(value As Boolean)
      If _IsTestingSqlServerConnection.Equals(value) = False Then
        _IsTestingSqlServerConnection = value
        TestSqlServerConnectionCommand.RaiseCanExecuteChanged()
        SelectSqlServerConnectionCommand.RaiseCanExecuteChanged()
        RaiseEvent TestingSqlServerConnection(Me, value)
        NotifyPropertyChanged("IsTestingSqlServerConnection")
      End If
    End Set
  End Property : Private _IsTestingSqlServerConnection As Boolean

  Public ReadOnly Property SelectDataLocationCommand As New DelegateCommand(Of Window)(AddressOf SelectDataLocation)

  Private Sub SelectDataLocation(parent As Window)
    Dim result As String = BrowseForFolder.ShowDialog(parent, "Select Data Location", FileLocations.Data)
    ' Only a non-empty folder choice replaces Data, so cancelling the dialog keeps the old value,
    ' and setting Data moves every derived folder with it.
    If result > "" Then
      FileLocations.Data = result
    End If
  End Sub

  Public ReadOnly Property SelectLocalCacheLocationCommand As New DelegateCommand(Of Window)(AddressOf SelectLocalCacheLocation)

  Private Sub SelectLocalCacheLocation(parent As Window)
    Dim result As String = BrowseForFolder.ShowDialog(parent, "Select Local Cache Location", FileLocations.LocalCache)
    ' Same rule for the cache folder, which only the Local location type and
    ' GetLocalPathWithProfile build on.
    If result > "" Then
      FileLocations.LocalCache = result
    End If
  End Sub

  Public ReadOnly Property AddAlternateMediaLocationCommand As New DelegateCommand(AddressOf AddAlternateMediaLocation)

  Private Sub AddAlternateMediaLocation()
    Dim location As New FileLocationsClass.AdditionalMediaLocation
    Dim subWindow As New AdditionalMediaLocationWindow

    ' Sorting by EndMediaId descending puts the highest end first; an empty list gives 0 through
    ' FirstOrDefault.
    Dim orderedList As IOrderedEnumerable(Of FileLocationsClass.AdditionalMediaLocation) = FileLocations.AdditionalMediaLocations.OrderByDescending(Function(l) l.EndMediaId)

    'getting the first (highest) endItem is costly if we sort everything, so we'll just get it once
    Dim highestEndItem As Integer = (From item In orderedList
                                     Select item.EndMediaId).FirstOrDefault

    If highestEndItem > 0 And highestEndItem < 99999999 Then
      location.StartMediaId = highestEndItem + 1
      ' The new range starts right after the highest end and runs to the multiple of 10000 above
      ' the start: after 20000 it offers 20001 to 30000, after 25000 it offers 25001 to 30000. An
      ' empty list, or a highest end already at 99999999, gets 10001 to 20000; the path defaults
      ' to the Media folder.
      location.EndMediaId = Math.Min(99999999, ((location.StartMediaId \ 10000) * 10000) + 10000)
    Else
      location.StartMediaId = 10001
      location.EndMediaId = 20000
    End If
    location.Path = FileLocations.Media

    subWindow.AllLocations = FileLocations.AdditionalMediaLocations
    subWindow.OriginalMediaLocation = location

    If subWindow.ShowDialog = True Then
      FileLocations.AdditionalMediaLocations.Add(location)
      ' A new collection sorted by StartMediaId is assigned rather than sorting in place, which
      ' raises the AdditionalMediaLocations change and keeps the order GetMediaItemBaseLocation
      ' depends on.
      FileLocations.AdditionalMediaLocations = New ObservableCollection(Of FileLocationsClass.AdditionalMediaLocation)((From item In FileLocations.AdditionalMediaLocations Order By item.StartMediaId).ToArray)
    End If

    subWindow.Close()
  End Sub

  Public ReadOnly Property EditAlternateMediaLocationCommand As New DelegateCommand(Of FileLocationsClass.AdditionalMediaLocation)(AddressOf EditAlternateMediaLocation)

  ''' <summary>
  ''' The existing item goes to the window as OriginalMediaLocation together with the full list;
  ''' nothing here re-sorts the list afterwards, unlike after an add.
  ''' </summary>
  Private Sub EditAlternateMediaLocation(location As FileLocationsClass.AdditionalMediaLocation)
    If location IsNot Nothing Then
      Dim subWindow As New AdditionalMediaLocationWindow
      subWindow.AllLocations = FileLocations.AdditionalMediaLocations
      subWindow.OriginalMediaLocation = location

      If subWindow.ShowDialog = True Then
      End If

      subWindow.Close()
    End If
  End Sub

  Public ReadOnly Property RemoveAlternateMediaLocationCommand As New DelegateCommand(Of FileLocationsClass.AdditionalMediaLocation)(AddressOf RemoveAlternateMediaLocation)

  Private Sub RemoveAlternateMediaLocation(item As FileLocationsClass.AdditionalMediaLocation)
    ' Removes by reference; an item not in the list, or Nothing, leaves it unchanged.
    FileLocations.AdditionalMediaLocations.Remove(item)
  End Sub

#End Region

#Region "IMetrics"

  Protected ReadOnly _MetricsWatcher As New Global.GaldeLio.Common5.Metrics.ObjectWatcher(Me)

  ''' <summary>
  ''' Values that are not strings are turned into text by implicit VB conversion. Add throws if a
  ''' key is already present, while IsLocalCacheEnabled is set through the indexer and overwrites
  ''' any earlier value.
  ''' </summary>
  Public Sub FillMetricsStatistics(props As Dictionary(Of String, String))
    props.Add("usingDefaultProfile", String.Equals(Me._ProfileName, "Profile1", StringComparison.InvariantCultureIgnoreCase))
    props.Add("debugMode", DebugMode.ToString)
    If _FileLocations IsNot Nothing Then
      With _FileLocations
        props("IsLocalCacheEnabled") = .IsLocalCacheEnabled

        If .Data Is Nothing Then
          props.Add("dataLocationType", IO.DriveType.Unknown.ToString)
        ' A leading \\ is classed as a UNC network path; otherwise the first drive whose root name
        ' prefixes Data gives the type, so C:\Data matches C:\, and no matching drive gives
        ' Unknown.
        ElseIf .Data.StartsWith("\\") Then
          props.Add("dataLocationType", "NetworkUnc")
        Else
          Dim node As DriveInfo = (From drv As DriveInfo In DriveInfo.GetDrives() Where .Data.StartsWith(drv.Name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
          If node Is Nothing Then
            props.Add("dataLocationType", IO.DriveType.Unknown.ToString)
          Else
            props.Add("dataLocationType", node.DriveType.ToString)
          End If
        End If
        If .AdditionalMediaLocations IsNot Nothing Then
          props.Add("additionalMediaLocations", .AdditionalMediaLocations.Count)
        End If
        props.Add("UseCustomDirectoryName", .UseCustomDirectoryName)
        If .SqlConnectionSettings IsNot Nothing Then
          With .SqlConnectionSettings
            props.Add("sqlAuthMode", .AuthenticationMode.ToString)
            ' Server names starting with this machine's name, localhost, 127.0 or (localdb) count
            ' as local and all others as remote; the instance type test below matches the
            ' \sqlexpress suffix ignoring case but the (localdb) part case-sensitively.
            If .ServerNameInstance.StartsWith(System.Environment.MachineName, StringComparison.InvariantCultureIgnoreCase) OrElse
               .ServerNameInstance.StartsWith("localhost", StringComparison.InvariantCultureIgnoreCase) OrElse
               .ServerNameInstance.StartsWith("127.0", StringComparison.InvariantCultureIgnoreCase) Then
              props.Add("sqlInstanceLocation", "local")
            ElseIf .ServerNameInstance.StartsWith("(localdb)", StringComparison.InvariantCultureIgnoreCase) Then
              props.Add("sqlInstanceLocation", "local")
            Else
              props.Add("sqlInstanceLocation", "remote")
            End If

            If .ServerNameInstance.EndsWith("\sqlexpress", StringComparison.InvariantCultureIgnoreCase) Then
              props.Add("sqlInstanceType", "sqlExpress")
            ElseIf .ServerNameInstance.Contains("(localdb)") Then
              props.Add("sqlInstanceType", "localdb")
            Else
              props.Add("sqlInstanceType", "sql")
            End If
          End With
        End If
      End With

    End If
  End Sub

#End Region

End Class
