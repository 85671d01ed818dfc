Imports GaldeLio.Common5.Metrics
Imports System.IO
Imports System.Runtime.Serialization
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5

Public Class Preferences
  ' <summary>Called by WCF to create the Preferences object</summary>
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Stays empty until SetPaths runs; the property is read-only, so callers can only change it
  ''' through SetPaths.
  ''' </summary>
  Private _BaseDirectory As String = ""
  ''' <summary>
  ''' Empty until SetPaths runs, and SavePreferences returns False while it is empty, so a
  ''' Preferences made with New alone cannot be saved.
  ''' </summary>
  Private _SettingsFilename As String = ""
  Public ReadOnly Property BaseDirectory As String
    Get
      Return _BaseDirectory
    End Get
  End Property
  ' <summary>Populates all file/folder/path information</summary>
  Public Sub SetPaths(usersBaseDirectory As String)
    ' For example, "D:\Prefs\Operator1" gives a settings file of
    ' "D:\Prefs\Operator1\Preferences.xml".
    _BaseDirectory = usersBaseDirectory
    _SettingsFilename = Path.Combine(_BaseDirectory, SETTINGS_FILENAME)
    ' Every section gets the same folder. Through the PreferencesBase setter, each assignment
    ' raises that section's PropertyChanged only when the value actually differs.
    _General.BaseDirectory = usersBaseDirectory
    _MediaItems.BaseDirectory = usersBaseDirectory
    _MediaLibrary.BaseDirectory = usersBaseDirectory
    _Favourites.BaseDirectory = usersBaseDirectory
    _ScheduleEdit.BaseDirectory = usersBaseDirectory
    _LogItems.BaseDirectory = usersBaseDirectory
    _SmoothEdit.BaseDirectory = usersBaseDirectory
    _SocialMedia.BaseDirectory = usersBaseDirectory
    _Layout.BaseDirectory = usersBaseDirectory
    _Pad.BaseDirectory = usersBaseDirectory
    _Players.BaseDirectory = usersBaseDirectory
    _Recorders.BaseDirectory = usersBaseDirectory
    _QuickRecorder.BaseDirectory = usersBaseDirectory
    _SegEdit.BaseDirectory = usersBaseDirectory
  End Sub
  ''' <summary>
  ''' Shared by GetUserPreferencesFilename and SetPaths, so the load path and the save path always
  ''' name the same file.
  ''' </summary>
  Private Const SETTINGS_FILENAME = "Preferences.xml"
  ' <summary>Returns the preferences filename for the specified user account</summary>
  ' <remarks>Each user can have different preferences</remarks>
  Public Shared Function GetUserPreferencesFilename(userName As String, settingsBaseFolder As String) As String
    ' A Nothing, empty or whitespace user name gives Nothing rather than a path. For example,
    ' ("Operator1", "D:\Prefs") gives "D:\Prefs\Operator1\Preferences.xml".
    If String.IsNullOrWhiteSpace(userName) Then Return Nothing
    Return Path.Combine(Path.Combine(settingsBaseFolder, userName), SETTINGS_FILENAME)
  End Function
  ' <summary>Returns true if the specified user account has existing preferences</summary>
  ' <remarks>If no, then just create a new preferences. User may not have logged in before</remarks>
  Public Shared Function UserPreferencesExists(userName As String, settingsBaseFolder As String) As Boolean
    EnterMethod2(DebugMode.Normal, $"Username='{userName}'")
    If String.IsNullOrWhiteSpace(userName) Then
      ExitMethod2(DebugMode.Normal, "No username specified")
      Return False
    End If
    ' True only when the user's Preferences.xml itself is present; the user folder existing on its
    ' own is not enough.
    Dim result = CheckFileExists(GetUserPreferencesFilename(userName, settingsBaseFolder))
    ExitMethod2(DebugMode.Normal, "Result:" & result.ToString)
    Return result
  End Function
  ' <summary>Loads the playouut preferences for the specified user account</summary>
  ' <remarks>The settingsBaseFolder is the root folder where the users settings are located.<para/>
  '  So the userpreferences are in a folder named by the user's name. This makes it easy to clone<para/>
  '  various settings based on different users, and allows for individual settings.</remarks>
  Public Shared Function LoadUserPreferences(userName As String, settingsBaseFolder As String, silentMode As Boolean) As Preferences
    EnterMethod($"Username='{userName}',SilentMode={silentMode.ToString}")
    If String.IsNullOrWhiteSpace(userName) Then
      ExitMethod("No username specified")
      Return Nothing
    End If
    ' The file path is worked out first, and the folder is taken back out of it, so both always
    ' agree.
    Dim filename = GetUserPreferencesFilename(userName, settingsBaseFolder)
    Dim preferencesFolder = Path.GetDirectoryName(filename)
    Try
      ' Seeding happens only when the user folder is created here. An existing folder, even an
      ' empty one, is never refilled from the template.
      If Not Directory.Exists(preferencesFolder) Then
        Directory.CreateDirectory(preferencesFolder)
        Dim templateFolder = Path.Combine(settingsBaseFolder, "_Template")
        If CheckDirectoryIsValid(templateFolder, True) = CheckDirectoryResultsEnum.Valid Then 'copy the folder
          Try
            ' The whole template folder is copied, so any Preferences.xml inside it becomes the
            ' new user's starting file. A copy failure is reported without silent mode and loading
            ' carries on.
            My.Computer.FileSystem.CopyDirectory(templateFolder, preferencesFolder, FileIO.UIOption.OnlyErrorDialogs)
          Catch ex As Exception
            ReportError($"copying the Template user account from '{templateFolder}' to '{preferencesFolder}'", ex, False)
          End Try
        End If
      End If
    Catch ex As Exception
      ' Only a failure to create the folder, or to check it, ends the load with Nothing.
      ReportError($"creating the User Preferences folder '{preferencesFolder}'", ex, silentMode)
      ExitMethod()
      Return Nothing
    End Try

    ' With no file, a fresh object with default sections is returned, and its paths are set so a
    ' later SavePreferences can write it.
    If Not CheckFileExists(filename) Then
      '' new settings file. create a new object for the user to set up
      Dim prefs As Preferences = New Preferences
      prefs.SetPaths(preferencesFolder)
      ExitMethod("no existing preferences file,so returning new empty preferences")
      Return prefs
    End If
    Try
      ' The folder comes from where the file was found, not from its contents, so SetPaths must
      ' run after ReadObject.
      Dim serializer As DataContractSerializer = New DataContractSerializer(GetType(Preferences))
      Using fs As StreamReader = New StreamReader(filename)
        Dim preferences As Preferences = serializer.ReadObject(fs.BaseStream)
        preferences.SetPaths(preferencesFolder)
        ExitMethod("Success")
        Return preferences
      End Using

    Catch sx As System.Runtime.Serialization.SerializationException
      ' A SerializationException whose message names root element 'Preferences' with an empty
      ' namespace is reported silently and replaced by new defaults. The next save then overwrites
      ' the old file.
      If sx.Message.Contains("'Preferences', namespace ''") Then
        ReportError("reading the legacy preferences from WestWind", sx, True)
        Dim preferences = New Preferences
        preferences.SetPaths(preferencesFolder)
        ExitMethod("returning new empty preferences")
        Return preferences
      End If
      ' Any other serialization failure, like the general case below, returns Nothing, so callers
      ' must handle a missing result.
      ReportError("reading the Preferences from " & filename, sx, silentMode)
      ExitMethod("Failed to read")
      Return Nothing

    Catch ex As Exception
      ReportError("reading the Preferences from " & filename, ex, silentMode)
      ExitMethod("Failed to read")
      Return Nothing
    End Try
  End Function
  ' <summary>Serializes the specified preferences to the supplied preferences filename</summary>
  Public Function SavePreferences(silentMode As Boolean) As Boolean
    ' Returns False without logging when SetPaths has not been called.
    If String.IsNullOrWhiteSpace(_SettingsFilename) Then Return False
    ' The save goes to "...\Preferences.tmp" first, so a serialization failure leaves the existing
    ' Preferences.xml untouched.
    Dim tempFilename = Path.ChangeExtension(_SettingsFilename, "tmp")
    Append($"tempFilename: {tempFilename}", DebugMode.Normal, DebugIndent.None)
    Try
      Dim serializer As DataContractSerializer = New DataContractSerializer(GetType(Preferences))
      ' False overwrites any .tmp left behind by an earlier failed save.
      Using fs As StreamWriter = New StreamWriter(tempFilename, False)
        serializer.WriteObject(fs.BaseStream, Me)
        fs.Close()
      End Using
    Catch ex As Exception
      ReportError($"saving your Myriad Preferences to the file '{_SettingsFilename}'", ex, silentMode)
      Return False
    End Try
    ' The old file is deleted before the move because File.Move throws when the destination
    ' exists. If the move then fails, the saved data exists only in the .tmp file.
    If CheckFileExists(_SettingsFilename) Then
      Try
        GeneralEx.DFSDelete(_SettingsFilename)
      Catch ex As Exception
        ReportError($"removing the old preferences file '{_SettingsFilename}'", ex, silentMode)
        ExitMethod2(DebugMode.Normal, "failed")
        Return False
      End Try
    End If
    Try
      System.IO.File.Move(tempFilename, _SettingsFilename)
    Catch ex As Exception
      ReportError($"renaming the temporary file '{tempFilename}' to '{_SettingsFilename}'", ex, silentMode)
      ExitMethod2(DebugMode.Normal, "failed")
      Return False
    End Try
    Return True
  End Function
  ''' <summary>
  ''' Created on the first SendPreferenceMetrics call and reused for later calls.
  ''' </summary>
  Private _MetricsWatcher As ObjectWatcher
  Public Sub SendPreferenceMetrics()
    If _MetricsWatcher Is Nothing Then _MetricsWatcher = New ObjectWatcher(Me)

    ' Each block hands the section new, empty dictionaries for its GetPreferenceMetrics override
    ' to fill. It then sends them as one event named "<Section>.Preferences"; ScheduleEdit is sent
    ' as "ScheduleEditor.Preferences". QuickRecorder is the one section with no block here.
    With General
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("General.Preferences", properties, metrics)
    End With

    With MediaItems
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("MediaItems.Preferences", properties, metrics)
    End With

    With MediaLibrary
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("MediaLibrary.Preferences", properties, metrics)
    End With

    With Favourites
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("Favourites.Preferences", properties, metrics)
    End With

    With Pad
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("Pad.Preferences", properties, metrics)
    End With

    With Layout
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("Layout.Preferences", properties, metrics)
    End With

    With LogItems
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("LogItems.Preferences", properties, metrics)
    End With

    With ScheduleEdit
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("ScheduleEditor.Preferences", properties, metrics)
    End With

    With SegEdit
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("SegEdit.Preferences", properties, metrics)
    End With

    With Players
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("Players.Preferences", properties, metrics)
    End With

    With Recorders
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("Recorders.Preferences", properties, metrics)
    End With

    With SmoothEdit
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("SmoothEdit.Preferences", properties, metrics)
    End With

    With SocialMedia
      Dim properties = New Dictionary(Of String, String)
      Dim metrics As New Dictionary(Of String, Double)
      .GetPreferenceMetrics(properties, metrics)
      _MetricsWatcher.TrackEvent("SocialMedia.Preferences", properties, metrics)
    End With

  End Sub
  ''' <summary>
  ''' Each section starts as a new instance, so a new Preferences object has default values
  ''' everywhere.
  ''' </summary>
  Public Property Layout As New LayoutPreferences
  Public Property Players As New PlayerPreferences
  Public Property Recorders As New RecorderPreferences
  Public Property SegEdit As New SegEditPreferences
  ''' <summary>
  ''' An explicit backing field, because SetPaths writes _General directly, just as it does the
  ''' other sections' backing fields.
  ''' </summary>
  Private _General As New GeneralPreferences
  Public Property General As GeneralPreferences
    Get
      Return _General
    End Get
    Set(value As GeneralPreferences)
      ' The value is replaced only when the current one is Nothing or not Equal to it. Nothing is
      ' raised on change, because Preferences does not itself implement change notification.
      If _General Is Nothing OrElse Not _General.Equals(value) Then
        _General = value
      End If
    End Set
  End Property
  Public Property MediaItems As New MediaItemPreferences
  Public Property MediaLibrary As New MediaLibraryPreferences
  Public Property Pad As New PadPreferences
  Public Property SmoothEdit As New SmoothEditPreferences
  Public Property Favourites As New FavouritesPreferences
  ''' <summary>
  ''' SetPaths gives this section its BaseDirectory, but SendPreferenceMetrics sends nothing for it.
  ''' </summary>
  Public Property QuickRecorder As New QuickRecorderPreferences
  Public Property LogItems As New LogItemPreferences
  Public Property ScheduleEdit As New ScheduleEditPreferences
  Public Property SocialMedia As New SocialMediaPreferences
End Class
