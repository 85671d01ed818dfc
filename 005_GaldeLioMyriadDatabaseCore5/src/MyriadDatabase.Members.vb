Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports Newtonsoft.Json

''' <summary>
''' The station enabler codes and the features they enable, the station logo's file, the split
''' group ranges, moving media files between items, and the legacy Instant Track presets and hour
''' assignments that an upgrade turns into clocks.
''' </summary>
Partial Public Class MyriadDatabase

    ''' <summary>The number of split group ranges (of twenty groups each).</summary>
    Public Const NUM_GROUP_RANGES As Integer = 20

#Region "Enabler codes"

    ''' <summary>
    ''' A station's enabler code: from the cache unless forceRead, otherwise read (and, with
    ''' forceRenewal, renewed) through the station's licence manager and cached.
    ''' </summary>
    Public Async Function ReadStationEnablerCodeAsync(stationId As Integer, Optional forceRead As Boolean = False, Optional forceRenewal As Boolean = False, Optional silentMode As Boolean = False) As Task(Of StationEnablerCodeInfo)
        Dim cached As StationEnablerCodeInfo = Nothing
        If Not forceRead AndAlso Not forceRenewal AndAlso _StationEnablerCodeCache.TryGetValue(stationId, cached) Then Return cached
        Try
            Dim manager As New StationEnablerCodeManager(Me, stationId)
            Await manager.GetEnablerCodeAsync(forceRenewal, silentMode)
            Dim info As New StationEnablerCodeInfo(manager)
            _StationEnablerCodeCache(stationId) = info
            Return info
        Catch ex As Exception
            ReportError($"reading the enabler code of station {stationId}", ex, silentMode)
            Return Nothing
        End Try
    End Function

    ''' <summary>True when the station's enabler code has not expired and enables all the features.</summary>
    Public Async Function IsStationFeatureEnabledAsync(stationId As Integer, features As EnablerCodeFeaturesFlags) As Task(Of Boolean)
        Dim info As StationEnablerCodeInfo = Await ReadStationEnablerCodeAsync(stationId, False, False, True)
        Return info IsNot Nothing AndAlso Not info.HasExpired AndAlso info.HasFeatureEnabled(features)
    End Function

#End Region

    ''' <summary>The file title of a station's logo, e.g. "StationLogo-Radio-0007.png".</summary>
    Public Function GetStationLogoFileTitle(stationId As Integer) As String
        Return $"StationLogo-{DatabaseDescription?.DBName}-{stationId.ToString("0000")}.png"
    End Function

    Private _Directories As MediaDirectories
    ''' <summary>Renames and moves the media files of one item to another.</summary>
    Public ReadOnly Property Directories As MediaDirectories
        Get
            If _Directories Is Nothing Then _Directories = New MediaDirectories(Me)
            Return _Directories
        End Get
    End Property

    Private _ItLegacyStorage As InstantTrackLegacyStorage
    ''' <summary>The presets and hour assignments of the Instant Track versions.</summary>
    Public ReadOnly Property ItLegacyStorage As InstantTrackLegacyStorage
        Get
            If _ItLegacyStorage Is Nothing Then _ItLegacyStorage = New InstantTrackLegacyStorage(Me)
            Return _ItLegacyStorage
        End Get
    End Property

End Class

''' <summary>
''' Moves an item's media files to another item in two steps: each file is first renamed to the
''' other item's title where it is (CalculateMovedFileNamesAsync, which the caller can undo from the
''' renames it lists), then moved to the folder of the item its new title names (MoveFilesAsync).
''' </summary>
Public Class MediaDirectories

    Private ReadOnly _Database As MyriadDatabase

    Public Sub New(database As MyriadDatabase)
        _Database = database
    End Sub

    ''' <summary>
    ''' Renames each file from sourceTitle to destinationTitle in its folder, replacing it in files
    ''' and adding (old name, new name, destination folder) to renamedFiles. False at the first
    ''' failure.
    ''' </summary>
    Public Function CalculateMovedFileNamesAsync(files As List(Of String), sourceTitle As String, destinationTitle As String, renamedFiles As List(Of Tuple(Of String, String, String)), Optional silentMode As Boolean = False) As Task(Of Boolean)
        For index As Integer = 0 To files.Count - 1
            Dim file As String = files(index)
            Dim name As String = Path.GetFileName(file)
            If Not name.StartsWith(sourceTitle, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim renamed As String = Path.Combine(Path.GetDirectoryName(file), destinationTitle & name.Substring(sourceTitle.Length))
            Try
                IO.File.Move(file, renamed)
            Catch ex As Exception
                ReportError($"renaming the media file '{file}'", ex, silentMode)
                Return Task.FromResult(False)
            End Try
            renamedFiles.Add(Tuple.Create(file, renamed, GetFolderForFile(renamed)))
            files(index) = renamed
        Next
        Return Task.FromResult(True)
    End Function

    ''' <summary>Moves each file to the folder of the item its title names; False when any could not be moved.</summary>
    Public Function MoveFilesAsync(files As List(Of String), Optional silentMode As Boolean = False) As Task(Of Boolean)
        Dim allMoved As Boolean = True
        For Each file In files
            Dim folder As String = GetFolderForFile(file)
            If folder = "" OrElse String.Equals(Path.GetDirectoryName(file), folder, StringComparison.OrdinalIgnoreCase) Then Continue For
            Try
                Directory.CreateDirectory(folder)
                IO.File.Move(file, Path.Combine(folder, Path.GetFileName(file)))
            Catch ex As Exception
                ReportError($"moving the media file '{file}' to '{folder}'", ex, silentMode)
                allMoved = False
            End Try
        Next
        Return Task.FromResult(allMoved)
    End Function

    ''' <summary>The media folder of the item whose id the file's name starts with, or "" when it names none.</summary>
    Private Function GetFolderForFile(file As String) As String
        Dim digits As String = New String(Path.GetFileName(file).TakeWhile(Function(c) Char.IsDigit(c)).ToArray)
        Dim mediaId As Integer
        If Not Integer.TryParse(digits, mediaId) Then Return ""
        Return If(_Database.Media?.GetMediaItemBasePath(mediaId), "")
    End Function

End Class

''' <summary>An Instant Track preset of the older versions (table InstantTrackPresets).</summary>
Public Class ItPreset
    Public Property Reference As Integer
    Public Property StationId As Integer
    Public Property PresetName As String = ""
    Public Property Settings As New ItPresetSettings
End Class

''' <summary>A preset's settings (stored as JSON): a clock's settings with its hour mode and artist separation.</summary>
Public Class ItPresetSettings
    Inherits Schedule.ClockSettings

    Public Property HourMode As Integer
    Public Property UseMinArtistSeparation As Boolean
    Public Property MinArtistSeparation As TimeSpan = TimeSpan.FromHours(1)
End Class

''' <summary>Reads the Instant Track presets.</summary>
Public Class InstantTrackLegacyStorage

    Private ReadOnly _Database As MyriadDatabase

    Public Sub New(database As MyriadDatabase)
        _Database = database
    End Sub

    ''' <summary>
    ''' The presets of a station (all stations for -1) in the database of scheduleStorage, whose
    ''' clocks they become. Nothing when they cannot be read.
    ''' </summary>
    Public Function ReadPresets(scheduleStorage As Schedule.Storage, stationId As Integer, silentMode As Boolean) As List(Of ItPreset)
        If scheduleStorage Is Nothing Then Return Nothing
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection()
                Using command As New SqlCommand("SELECT Reference, StationId, PresetName, Settings FROM InstantTrackPresets WHERE (@StationId = -1 OR StationId = @StationId) ORDER BY StationId, PresetName", connection)
                    command.Parameters.Add("@StationId", SqlDbType.Int).Value = stationId
                    Using reader As SqlDataReader = command.ExecuteReader()
                        Dim presets As New List(Of ItPreset)
                        While reader.Read()
                            presets.Add(New ItPreset With {
                                .Reference = SafeItem(Of Integer)(reader, "Reference", 0),
                                .StationId = SafeItem(Of Integer)(reader, "StationId", 0),
                                .PresetName = SafeItem(reader, "PresetName", ""),
                                .Settings = If(JsonConvert.DeserializeObject(Of ItPresetSettings)(SafeItem(reader, "Settings", "")), New ItPresetSettings)})
                        End While
                        Return presets
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ReportError("reading the Instant Track presets", ex, silentMode)
            Return Nothing
        End Try
    End Function

End Class

''' <summary>The Instant Track preset assigned to each hour of a station (table ScheduleAssignments).</summary>
Public Class ItAssignmentSet

    Public Class HourAssignment
        Public Property HourDateTimeUtc As Date
        Public Property PresetName As String = ""
    End Class

    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _Station As StationInfo

    Public Sub New(database As MyriadDatabase, station As StationInfo)
        _Database = database
        _Station = station
    End Sub

    Public ReadOnly Property HourAssignments As New List(Of HourAssignment)

    ''' <summary>Reads the station's hour assignments, in hour order; False when they cannot be read.</summary>
    Public Function ReadFromDatabase(silentMode As Boolean) As Boolean
        HourAssignments.Clear()
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection()
                Using command As New SqlCommand("SELECT HourDateTimeUtc, PresetName FROM ScheduleAssignments WHERE StationId = @StationId ORDER BY HourDateTimeUtc", connection)
                    command.Parameters.Add("@StationId", SqlDbType.Int).Value = _Station.StationId
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            HourAssignments.Add(New HourAssignment With {
                                .HourDateTimeUtc = Date.SpecifyKind(SafeItem(Of Date)(reader, "HourDateTimeUtc", Date.MinValue), DateTimeKind.Utc),
                                .PresetName = SafeItem(reader, "PresetName", "")})
                        End While
                    End Using
                End Using
            End Using
            Return True
        Catch ex As Exception
            ReportError("reading the Instant Track hour assignments", ex, silentMode)
            Return False
        End Try
    End Function

End Class
