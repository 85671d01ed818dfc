Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Serialization
Imports GaldeLio.Common5

''' <summary>
''' Where a station's main or advert log files are found and how each file is named: Prefix, the
''' hour's date in FilenameFormat, then Suffix, in each of FilePaths. Relative paths and the
''' %Myriad...% variables are taken against the database's data folders. The station settings store
''' each value under SettingsPrefix.
''' </summary>
Public Class LogFilesLocation

    Private ReadOnly _MyriadDatabase As MyriadDatabase
    Private ReadOnly _StationId As Integer

    ''' <param name="relatedSuffixEnabled">True where each log has a related file (the advert reconciliation) named with RelatedSuffix.</param>
    ''' <param name="multiplePathsEnabled">True where a log may come from several folders at once; otherwise only the first path is used.</param>
    Public Sub New(myriadDatabase As MyriadDatabase, stationId As Integer, settingsPrefix As String, relatedSuffixEnabled As Boolean, multiplePathsEnabled As Boolean)
        _MyriadDatabase = myriadDatabase
        _StationId = stationId
        Me.SettingsPrefix = settingsPrefix
        Me.RelatedSuffixEnabled = relatedSuffixEnabled
        Me.MultiplePathsEnabled = multiplePathsEnabled
    End Sub

    <DataMember> Public Property SettingsPrefix As String
    <DataMember> Public Property RelatedSuffixEnabled As Boolean
    <DataMember> Public Property MultiplePathsEnabled As Boolean
    <DataMember> Public Property IsImportEnabled As Boolean
    <DataMember> Public Property FilePaths As New ObservableCollection(Of String)
    <DataMember> Public Property FilenameFormat As String = "yyMMdd"
    <DataMember> Public Property UseUTCForFilenames As Boolean
    <DataMember> Public Property Prefix As String = ""
    <DataMember> Public Property Suffix As String = ".log"
    <DataMember> Public Property RelatedSuffix As String = ".rec"
    <DataMember> Public Property MediaFieldIsExternalReference As Boolean
    <DataMember> Public Property RemoveAdsFromBreaks As Boolean
    <DataMember> Public Property UseHourOffset As Boolean
    <DataMember> Public Property HourOffset As Integer

    ''' <summary>When the logs were last sent to the station, and by whom (SetLogsLastSent).</summary>
    <DataMember> Public Property LogsLastSent As Date?
    <DataMember> Public Property LogsLastSentBy As String = ""

    Public ReadOnly Property HasFilePath As Boolean
        Get
            Return FilePaths IsNot Nothing AndAlso FilePaths.Any(Function(p) Not String.IsNullOrWhiteSpace(p))
        End Get
    End Property

    ''' <summary>The first folder; setting it replaces that folder, or adds it to an empty list.</summary>
    Public Property FirstFilePath As String
        Get
            Return If(FilePaths?.FirstOrDefault(), "")
        End Get
        Set(value As String)
            If FilePaths Is Nothing Then FilePaths = New ObservableCollection(Of String)
            If FilePaths.Count = 0 Then
                FilePaths.Add(value)
            Else
                FilePaths(0) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The full name of the log file for the hour of logDate in each folder (only the first folder
    ''' unless MultiplePathsEnabled), in folder order.
    ''' </summary>
    Public Function GetFilenames(logDate As Date) As List(Of String)
        Dim fileTitle As String = Prefix & logDate.ToString(FilenameFormat) & Suffix
        Dim folders = If(FilePaths, New ObservableCollection(Of String)).Where(Function(p) Not String.IsNullOrWhiteSpace(p))
        If Not MultiplePathsEnabled Then folders = folders.Take(1)
        Return folders.Select(Function(folder) Path.Combine(GetFullFolder(folder), fileTitle)).ToList()
    End Function

    ''' <summary>A folder with its %Myriad...% variables expanded, and a relative one taken from the data folder.</summary>
    Private Function GetFullFolder(folder As String) As String
        Dim locations = _MyriadDatabase?.FileLocations
        If locations Is Nothing Then Return folder
        Dim expanded As String = locations.ExpandPathVariables(folder)
        If Path.IsPathRooted(expanded) OrElse String.IsNullOrEmpty(locations.Data) Then Return expanded
        Return Path.Combine(locations.Data, expanded)
    End Function

    ''' <summary>
    ''' Records that the logs were sent, here and in the station's settings (SettingsPrefix
    ''' .LogsLastSent in round-trip format and .LogsLastSentBy).
    ''' </summary>
    Public Sub SetLogsLastSent(sentTime As Date, userName As String)
        LogsLastSent = sentTime
        LogsLastSentBy = userName
        If _MyriadDatabase Is Nothing Then Return
        Try
            Using connection = _MyriadDatabase.GetNewDbConnection()
                Dim writer As New StationSettings(_MyriadDatabase, _StationId)
                writer.WriteStringSettingToDatabase(connection, SettingsPrefix & ".LogsLastSent", sentTime.ToString("o"), "", True)
                writer.WriteStringSettingToDatabase(connection, SettingsPrefix & ".LogsLastSentBy", userName, "", True)
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("recording when the logs were last sent", ex, True)
        End Try
    End Sub

End Class
