' Stores a station's settings as rows of a StationSettings table, keyed by station id and item
' name, and holds the settings groups those rows fill. Writes go through the string and numeric
' writers. Each one deletes the row when the value equals its default, and otherwise updates the
' row, inserting it only when the update matched nothing. Boolean and time-span values are turned
' into numbers first. Log-file locations are read from an already loaded DataTable and written
' back under keys built from their SettingsPrefix, so the reader and the writer must agree on key
' names and defaults.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Xaml
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections.Directory
Imports System.ComponentModel
Imports GaldeLio.Common5.Metrics

Partial Public Class StationSettings
    Implements INotifyPropertyChanged

    Private ReadOnly _Metrics As New ObjectWatcher(Me)

    ''' <summary>
    ''' Chains to the parameterless constructor first, so MyriadItemTypeDetails is filled before the
    ''' database, station and the two log locations are set. Each location starts with FirstFilePath
    ''' set to a relative folder.
    ''' </summary>
    Public Sub New(ByVal myriadDatabase As MyriadDatabase, ByVal stationId As Integer)
        Me.New()
        Me.MyriadDatabase = myriadDatabase
        Me.StationId = stationId

        MainLogs = New LogFilesLocation(myriadDatabase, stationId, "MainLogs", False, False) With {.FirstFilePath = "Logs\Main"}
        AdvertLogs = New LogFilesLocation(myriadDatabase, stationId, "AdvertsLogs", True, True) With {.FirstFilePath = "Logs\Adverts"}
    End Sub

    ''' <summary>
    ''' Each settings group is created with its own defaults when the object is built, so these
    ''' fields start non-null for every instance, including one made through the parameterless
    ''' constructor.
    ''' </summary>
    Private _Qae As New QaeSettings

    Private _AutoTrim As New AutoTrimSettings

    Private _LogDisplay As New LogDisplaySettings

    Private _LogEditing As New LogEditingSettings

    Private _Ocp As New OcpSettingsClass

    Private _Split As New SplitSettingsClass

    Private _LogImport As New LogImportSettings

    Private _SegueEditor As New SegueEditorSettingsClass

    Private _AutoHooks As New AutoHookSettingsClass

    Private _Scheduling As New SchedulingSettings

    Private _Library As New LibrarySettings


    Private _InternetServices As New InternetServicesSettings

    Private _Weather As New WeatherSettings

    Private _Traffic As New TrafficSettings


    ''' <summary>
    ''' Seeds MyriadItemTypeDetails from GetNewMyriadItemTypeDetails and leaves MyriadDatabase and
    ''' StationId unset. The public constructor sets them afterwards.
    ''' </summary>
    Friend Sub New()
        MyriadItemTypeDetails = New ObservableCollection(Of MyriadItemTypeDetailsClass)(GetNewMyriadItemTypeDetails)
    End Sub

    ''' <summary>
    ''' Stores one text setting for the current _StationId over an open connection and returns True
    ''' on success. A value that is Nothing or equals its default is kept as no row at all, so
    ''' readers fall back to the default. Any other value updates the existing row, or inserts one
    ''' when no row exists. Errors from executing the commands are passed to ___BRDebug.ReportError
    ''' with silentMode and give a False result.
    ''' </summary>
    Friend Function WriteStringSettingToDatabase(ByVal cn As SqlConnection, ByVal itemName As String, ByVal itemValue As String, ByVal defaultValue As String, ByVal silentMode As Boolean) As Boolean
        Dim dm As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(dm, String.Format("itemName:'{0}',itemValue:'{1}',default:'{2}'", itemName, itemValue, defaultValue), "WriteStringSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4173)

        If cn Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No Connection Specified", "WriteStringSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4176)
            Return False
        End If

        ' In Visual Basic, = treats Nothing as equal to an empty string, so a Nothing item name is
        ' rejected here too.
        If itemName = "" Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No ItemName Specified", "WriteStringSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4180)
            Return False
        End If

        Dim sql As String
        ' Equals is ordinal and case-sensitive: a FilenameFormat of "YYMMDD" against the default
        ' "yyMMdd" keeps a row, while exactly "yyMMdd" deletes it. Deleting a row that does not
        ' exist affects nothing and still counts as success.
        If itemValue Is Nothing OrElse itemValue.Equals(defaultValue) Then
            sql = "DELETE FROM [StationSettings] WHERE [StationId]=@StationId AND [Item]=@settingName"
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@StationId", _StationId)
                cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = itemName
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ___BRDebug.ReportError(String.Format("removing the default value for the station setting {0}", itemName), ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteStringSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4198)
                    Return False
                End Try
            End Using
        Else
            ' Writing a string sets NumericValue to NULL. A row last written by
            ' WriteNumericSettingToDatabase under the same item name then holds only the string.
            Dim updateSql As String = "UPDATE [StationSettings] SET [StringValue]=@value,[NumericValue]=@NumericValue WHERE [StationId]=@StationId AND  [Item]=@settingName"
            Using cmd As New SqlCommand(updateSql, cn)
                cmd.Parameters.AddWithValue("@StationId", _StationId)
                cmd.Parameters.Add("@value", SqlDbType.NVarChar).Value = itemValue
                cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = itemName
                cmd.Parameters.Add("@NumericValue", SqlDbType.Float).Value = DBNull.Value
                Try
                    ' Zero affected rows means no row exists yet for this station and item, so the
                    ' insert creates it. The insert leaves NumericValue out.
                    If cmd.ExecuteNonQuery() = 0 Then
                        Using insertCmd As New SqlCommand("INSERT INTO [StationSettings] ([StationId],[Item],[StringValue]) VALUES (@StationId,@settingName,@value)", cn)
                            insertCmd.Parameters.AddWithValue("@StationId", _StationId)
                            insertCmd.Parameters.Add("@value", SqlDbType.NVarChar).Value = itemValue.ToString()
                            insertCmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = itemName
                            Try
                                insertCmd.ExecuteNonQuery()
                            Catch ex As Exception
                                ' An insert failure is reported and returned here with its own
                                ' message, so it does not reach the outer handler's update
                                ' message.
                                ___BRDebug.ReportError(String.Format("inserting the new value for the station setting {0}", itemName), ex, silentMode)
                                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteStringSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4228)
                                Return False
                            End Try
                        End Using
                    End If
                Catch ex As Exception
                    ' Reached when the UPDATE itself fails.
                    ___BRDebug.ReportError(String.Format("updating the value for the station setting {0}", itemName), ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteStringSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4237)
                    Return False
                End Try
            End Using
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", "WriteStringSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4243)
        Return True
    End Function

    ''' <summary>
    ''' CInt(True) is -1 in Visual Basic, so True is stored as NumericValue -1 and False as 0. With
    ''' a default of False, writing False removes the row.
    ''' </summary>
    Friend Function WriteBooleanSettingToDatabase(ByVal cn As SqlConnection, ByVal itemName As String, ByVal itemValue As Boolean, ByVal defaultValue As Boolean, ByVal silentMode As Boolean) As Boolean
        Return WriteNumericSettingToDatabase(cn, itemName, CInt(itemValue), CInt(defaultValue), silentMode)
    End Function

    ''' <summary>
    ''' Stored as total seconds with the fraction kept: 90 seconds becomes 90.0 and 1.5 seconds
    ''' becomes 1.5. A value whose seconds equal the default's removes the row.
    ''' </summary>
    Friend Function WriteTimeSpanSettingToDatabase(ByVal cn As SqlConnection, ByVal itemName As String, ByVal itemValue As TimeSpan, ByVal defaultValue As TimeSpan, ByVal silentMode As Boolean) As Boolean
        Return WriteNumericSettingToDatabase(cn, itemName, itemValue.TotalSeconds, defaultValue.TotalSeconds, silentMode)
    End Function

    ''' <summary>
    ''' Numeric counterpart of WriteStringSettingToDatabase, with the same argument checks,
    ''' delete-on-default rule, update-then-insert order and False-on-error result. The Boolean and
    ''' time-span writers both end here.
    ''' </summary>
    Friend Function WriteNumericSettingToDatabase(ByVal cn As SqlConnection, ByVal itemName As String, ByVal itemValue As Double, ByVal defaultValue As Double, ByVal silentMode As Boolean) As Boolean
        Dim dm As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(dm, String.Format("itemName:'{0}',itemValue:'{1}',default:'{2}'", itemName, itemValue, defaultValue), "WriteNumericSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4257)

        If cn Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No Connection Specified", "WriteNumericSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4260)
            Return False
        End If

        If itemName = "" Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No ItemName Specified", "WriteNumericSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4264)
            Return False
        End If

        Dim sql As String
        ' The comparison is exact, so a value that differs from the default only by rounding is
        ' still written as a row.
        If itemValue.Equals(defaultValue) Then
            sql = "DELETE FROM [StationSettings] WHERE [StationId]=@StationId AND [Item]=@settingName"
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@StationId", _StationId)
                cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = itemName
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ___BRDebug.ReportError(String.Format("removing the default value for the station setting {0}", itemName), ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteNumericSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4282)
                    Return False
                End Try
            End Using
        Else
            ' Sets StringValue to NULL, so a row that held text before keeps only the number.
            Dim updateSql As String = "UPDATE [StationSettings] SET [StringValue]=@StringValue,[NumericValue]=@NumericValue WHERE [StationId]=@StationId AND  [Item]=@settingName"
            Using cmd As New SqlCommand(updateSql, cn)
                cmd.Parameters.AddWithValue("@StationId", _StationId)
                cmd.Parameters.Add("@StringValue", SqlDbType.NVarChar).Value = DBNull.Value
                cmd.Parameters.Add("@NumericValue", SqlDbType.Float).Value = itemValue
                cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = itemName
                Try
                    ' As in the string writer, the insert runs only when the update touched no
                    ' row. Here the insert leaves StringValue out.
                    If cmd.ExecuteNonQuery() = 0 Then
                        Using insertCmd As New SqlCommand("INSERT INTO [StationSettings] ([StationId],[Item],[NumericValue]) VALUES (@StationId,@settingName,@NumericValue)", cn)
                            insertCmd.Parameters.AddWithValue("@StationId", _StationId)
                            insertCmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = itemName
                            insertCmd.Parameters.Add("@NumericValue", SqlDbType.Float).Value = itemValue
                            Try
                                insertCmd.ExecuteNonQuery()
                            Catch ex As Exception
                                ___BRDebug.ReportError(String.Format("inserting the new value for the station setting {0}", itemName), ex, silentMode)
                                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteNumericSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4312)
                                Return False
                            End Try
                        End Using
                    End If
                Catch ex As Exception
                    ___BRDebug.ReportError(String.Format("updating the value for the station setting {0}", itemName), ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteNumericSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4321)
                    Return False
                End Try
            End Using
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", "WriteNumericSettingToDatabase", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 4327)
        Return True
    End Function

    ''' <summary>
    ''' Fills a LogFilesLocation from the loaded settings table, using keys formed from
    ''' SettingsPrefix plus a suffix. Missing keys fall back to the same defaults that
    ''' WriteLogsLocationToDatabase compares against, so a setting deleted for being default reads
    ''' back as that default. Nothing happens if either argument is Nothing.
    ''' </summary>
    Private Sub ReadLogsLocationFromDatatable(ByVal settingsDatatable As DataTable, ByVal logsLocation As LogFilesLocation)
        If settingsDatatable IsNot Nothing AndAlso logsLocation IsNot Nothing Then
            With logsLocation
                Dim paths As New ObservableCollection(Of String)
                ' -1 marks that no count is stored. The writer always stores the count with a
                ' default of -1, and a real count is never -1, so -1 here means data that holds
                ' only a single FilePath key.
                Dim numberFilePaths As Double = ReadNumericSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".NumberFilePaths", -1)
                If numberFilePaths = -1 Then
                    ' In the single-path form, import is switched on whenever a path is present
                    ' instead of being read from IsImportEnabled. Any non-empty string compares
                    ' greater than "" here, including one of spaces only.
                    Dim filePath As String = ReadStringSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".FilePath", "")
                    If filePath > "" Then
                        paths.Add(filePath)
                        .IsImportEnabled = True
                    End If
                Else
                    ' With NumberFilePaths 3, the loop reads the keys ending FilePath1, FilePath2
                    ' and FilePath3. Blank or missing ones are skipped, so the list can be shorter
                    ' than the count. A count of 0 runs no iterations and leaves an empty list.
                    .IsImportEnabled = ReadBooleanSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".IsImportEnabled", False)
                    For i As Double = 1 To numberFilePaths
                        Dim filePath As String = ""
                        ' The loop variable is a Double, but CStr(1.0) gives "1", which matches
                        ' the integer suffixes the writer uses.
                        filePath = ReadStringSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".FilePath" & CStr(i), "")
                        If Not String.IsNullOrWhiteSpace(filePath) Then
                            paths.Add(filePath)
                        End If
                    Next
                End If
                ' The collection is replaced as a whole rather than edited in place.
                .FilePaths = paths
                .FilenameFormat = ReadStringSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".FilenameFormat", "yyMMdd")
                .UseUTCForFilenames = ReadBooleanSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".UseUTCForFilenames", False)
                .Prefix = ReadStringSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".Prefix", "")
                .Suffix = ReadStringSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".Suffix", ".log")
                ' RelatedSuffix is read only when RelatedSuffixEnabled is set, matching the
                ' writer. Otherwise the location keeps whatever value it already had.
                If .RelatedSuffixEnabled Then
                    .RelatedSuffix = ReadStringSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".RelatedSuffix", ".rec")
                End If
                .MediaFieldIsExternalReference = ReadBooleanSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".MediaFieldIsExternalReference", False)
                .RemoveAdsFromBreaks = ReadBooleanSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".RemoveAdsFromBreaks", False)
                .UseHourOffset = ReadBooleanSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".UseHourOffset", False)
                ' CInt rounds halves to the even number, so a stored 2.5 reads as 2 and 3.5 reads
                ' as 4.
                .HourOffset = CInt(ReadNumericSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".HourOffset", 0))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes each field of a LogFilesLocation back under the key names
    ''' ReadLogsLocationFromDatatable reads. Each write's Boolean result is ignored, so one failed
    ''' setting does not stop the rest. Nothing is written if the connection or the location is
    ''' Nothing.
    ''' </summary>
    Friend Sub WriteLogsLocationToDatabase(ByVal connection As SqlConnection, ByVal logsLocation As LogFilesLocation, ByVal silentMode As Boolean)
        If connection IsNot Nothing AndAlso logsLocation IsNot Nothing Then
            With logsLocation
                ' The count is written with a default of -1, so even zero paths gets a row. That
                ' row tells the reader to use the numbered keys rather than the single FilePath
                ' key.
                WriteNumericSettingToDatabase(connection, .SettingsPrefix & ".NumberFilePaths", .FilePaths.Count, -1, silentMode)
                For i As Integer = 1 To .FilePaths.Count
                    ' Keys are 1-based while FilePaths is 0-based, hence i - 1. An empty path
                    ' equals the default "" and deletes its key, which the reader then treats as
                    ' blank and skips.
                    WriteStringSettingToDatabase(connection, .SettingsPrefix & ".FilePath" & CStr(i), .FilePaths(i - 1), "", silentMode)
                Next
                WriteBooleanSettingToDatabase(connection, .SettingsPrefix & ".IsImportEnabled", .IsImportEnabled, False, silentMode)
                WriteStringSettingToDatabase(connection, .SettingsPrefix & ".FilenameFormat", .FilenameFormat, "yyMMdd", silentMode)
                WriteBooleanSettingToDatabase(connection, .SettingsPrefix & ".UseUTCForFilenames", .UseUTCForFilenames, False, silentMode)
                WriteStringSettingToDatabase(connection, .SettingsPrefix & ".Prefix", .Prefix, "", silentMode)
                WriteStringSettingToDatabase(connection, .SettingsPrefix & ".Suffix", .Suffix, ".log", silentMode)
                ' Guarded the same way as the read, so locations without RelatedSuffixEnabled
                ' never touch this key.
                If .RelatedSuffixEnabled Then
                    WriteStringSettingToDatabase(connection, .SettingsPrefix & ".RelatedSuffix", .RelatedSuffix, ".rec", silentMode)
                End If
                WriteBooleanSettingToDatabase(connection, .SettingsPrefix & ".MediaFieldIsExternalReference", .MediaFieldIsExternalReference, False, silentMode)
                WriteBooleanSettingToDatabase(connection, .SettingsPrefix & ".RemoveAdsFromBreaks", .RemoveAdsFromBreaks, False, silentMode)
                WriteBooleanSettingToDatabase(connection, .SettingsPrefix & ".UseHourOffset", .UseHourOffset, False, silentMode)
                WriteNumericSettingToDatabase(connection, .SettingsPrefix & ".HourOffset", .HourOffset, 0, silentMode)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds the path of the NowPlaying XML file in the database's Stations folder, from the
    ''' database name and a four-digit station id. DBName Main and StationId 7 give
    ''' NowPlaying-Main-0007.xml. Returns an empty string when no database is set.
    ''' </summary>
    Public Function GetNowPlayingBillboardFilename() As String

        If MyriadDatabase Is Nothing Then Return ""

        Dim db As MyriadDatabase = MyriadDatabase
        Return System.IO.Path.Combine(db.FileLocations.Stations, "NowPlaying-" & db.DatabaseDescription.DBName & "-" & StationId.ToString("0000") & ".xml")

    End Function

    ''' <summary>
    ''' Holds a group of option values with their in-code defaults. Only the setters for the three
    ''' item counts raise PropertyChanged, and only when the value actually changes. The other
    ''' setters just store the value.
    ''' </summary>
    Public Class QaeSettings
        Implements INotifyPropertyChanged

#Region "QaeSettings Property Changed"
        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Protected Friend lets code elsewhere in the assembly raise change notices for this
        ''' object.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub
#End Region
        Public Sub New()
            'Initialise Defaults
        End Sub

        Private _SweeperPosition As SweeperPositionEnum = SweeperPositionEnum.IntroEnd
        Public Property SweeperPosition As SweeperPositionEnum
            Get
                Return _SweeperPosition
            End Get
            Set(value As SweeperPositionEnum)
                _SweeperPosition = value
            End Set
        End Property

        Private _JumpToNowBeforeStarting As Boolean = False
        Public Property JumpToNowBeforeStarting As Boolean
            Get
                Return _JumpToNowBeforeStarting
            End Get
            Set(value As Boolean)
                _JumpToNowBeforeStarting = value
            End Set
        End Property

        Private _WarnUserIfStartingLogFromWrongHour As Boolean = True
        Public Property WarnUserIfStartingLogFromWrongHour As Boolean
            Get
                Return _WarnUserIfStartingLogFromWrongHour
            End Get
            Set(value As Boolean)
                _WarnUserIfStartingLogFromWrongHour = value
            End Set
        End Property

        Private _AutoRestartDelayDuration As TimeSpan = TimeSpan.FromSeconds(10)
        Public Property AutoRestartDelayDuration As TimeSpan
            Get
                Return _AutoRestartDelayDuration
            End Get
            Set(value As TimeSpan)
                _AutoRestartDelayDuration = value
            End Set
        End Property

        Private _AutoRestartIsEnabled As Boolean = True
        Public Property AutoRestartIsEnabled As Boolean
            Get
                Return _AutoRestartIsEnabled
            End Get
            Set(value As Boolean)
                _AutoRestartIsEnabled = value
            End Set
        End Property

        Private _MaxNumberCuedActiveItems As Integer = 2
        Public Property MaxNumberCuedActiveItems As Integer
            Get
                Return _MaxNumberCuedActiveItems
            End Get
            Set(value As Integer)
                ' The Equals check suppresses the event when the same value is assigned again.
                If Not _MaxNumberCuedActiveItems.Equals(value) Then
                    _MaxNumberCuedActiveItems = value
                    NotifyPropertyChanged("MaxNumberCuedActiveItems")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Adds the cued limit and the extra cache count: 2 + 0 = 2 with the defaults, or 5 when
        ''' AdditionalActiveItemsToCache is 3. Both values are read live, so the result follows
        ''' later changes to either.
        ''' </summary>
        Public Function GetMaxNumberActiveItemsAhead() As Integer
            Return _MaxNumberCuedActiveItems + _AdditionalActiveItemsToCache
        End Function

        Private _AdditionalActiveItemsToCache As Integer = 0
        Public Property AdditionalActiveItemsToCache As Integer
            Get
                Return _AdditionalActiveItemsToCache
            End Get
            Set(value As Integer)
                ' The clamp runs before the change check, so assigning -4 while the value is
                ' already 0 raises no notification.
                If value < 0 Then value = 0 'Can Not be negative
                If Not _AdditionalActiveItemsToCache.Equals(value) Then
                    _AdditionalActiveItemsToCache = value
                    NotifyPropertyChanged("AdditionalActiveItemsToCache")
                End If
            End Set
        End Property

        Private _MaxNumberFullyCuedActiveMediaItems As Integer = 1
        Public Property MaxNumberFullyCuedActiveMediaItems As Integer
            Get
                Return _MaxNumberFullyCuedActiveMediaItems
            End Get
            Set(value As Integer)
                ' Same change-only notification rule as MaxNumberCuedActiveItems. This count
                ' defaults to 1, below the cued limit's default of 2.
                If Not _MaxNumberFullyCuedActiveMediaItems.Equals(value) Then
                    _MaxNumberFullyCuedActiveMediaItems = value
                    NotifyPropertyChanged("MaxNumberFullyCuedActiveMediaItems")
                End If
            End Set
        End Property

        Private _FadeAudioOnLogGo As Boolean = True
        Public Property FadeAudioOnLogGo As Boolean
            Get
                Return _FadeAudioOnLogGo
            End Get
            Set(value As Boolean)
                _FadeAudioOnLogGo = value
            End Set
        End Property

        Private _GoFadeDuration As TimeSpan = TimeSpan.FromSeconds(4)
        Public Property GoFadeDuration As TimeSpan
            Get
                Return _GoFadeDuration
            End Get
            Set(value As TimeSpan)
                _GoFadeDuration = value
            End Set
        End Property

        Private _FadeAudioOnPlayerPlay As Boolean = True
        Public Property FadeAudioOnPlayerPlay As Boolean
            Get
                Return _FadeAudioOnPlayerPlay
            End Get
            Set(value As Boolean)
                _FadeAudioOnPlayerPlay = value
            End Set
        End Property

        Private _PlayerFadeDuration As TimeSpan = TimeSpan.FromSeconds(4)
        Public Property PlayerFadeDuration As TimeSpan
            Get
                Return _PlayerFadeDuration
            End Get
            Set(value As TimeSpan)
                _PlayerFadeDuration = value
            End Set
        End Property

        Private _PreCueDuration As TimeSpan = TimeSpan.FromSeconds(30)
        Public Property PreCueDuration As TimeSpan
            Get
                Return _PreCueDuration
            End Get
            Set(value As TimeSpan)
                _PreCueDuration = value
            End Set
        End Property

        Private _PreCueIsDelayed As Boolean = True
        Public Property PreCueIsDelayed As Boolean
            Get
                Return _PreCueIsDelayed
            End Get
            Set(value As Boolean)
                _PreCueIsDelayed = value
            End Set
        End Property

        Private _WaitForAbsoluteTimes As Boolean = True
        Public Property WaitForAbsoluteTimes As Boolean
            Get
                Return _WaitForAbsoluteTimes
            End Get
            Set(value As Boolean)
                _WaitForAbsoluteTimes = value
            End Set
        End Property

        Private _MinimumCalculationDuration As TimeSpan = TimeSpan.FromSeconds(15)
        Public Property MinimumCalculationDuration As TimeSpan
            Get
                Return _MinimumCalculationDuration
            End Get
            Set(value As TimeSpan)
                _MinimumCalculationDuration = value
            End Set
        End Property

        Private _WriteAdvertReconciliation As Boolean = True
        Public Property WriteAdvertReconciliation As Boolean
            Get
                Return _WriteAdvertReconciliation
            End Get
            Set(value As Boolean)
                _WriteAdvertReconciliation = value
            End Set
        End Property


    End Class
    Partial Public Class AutoTrimSettings
        Implements INotifyPropertyChanged




        ''' <summary>
        ''' Both fields have no initializer, so they start as False.
        ''' </summary>
        Private _EnableTimeStretch As Boolean

        Private _AllowLinksToBeDroppedWhenSongsAreDropped As Boolean

    End Class
End Class
