Imports System.IO
Imports System.Text
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware

''' <summary>
''' Helpers the playout views share, on top of the database core's (DbCoreShared: how a command
''' was invoked, among others): whether a log hour or item may be edited, the log clipboard, view
''' items for log items, browsing the library, quick cueing, media pack contents and picking a
''' hardware line.
''' </summary>
Public NotInheritable Class PlayoutCoreShared
    Inherits DbCoreShared

    Private Sub New()
    End Sub


#Region "Editing the log"

    ''' <summary>
    ''' Whether an hour may be edited. Yes, Success and NoChangesNeeded are one value: the edit may go
    ''' ahead.
    ''' </summary>
    Public Enum CanEditHourResultEnum
        Yes = 0
        Success = Yes
        NoChangesNeeded = Yes
        ''' <summary>The hour has already ended</summary>
        HourHasEnded = 1
        ''' <summary>The user chose not to edit</summary>
        Cancelled = 2
        NoLog = 3
    End Enum

    Public Enum AllowUserActionResult
        Allow = 0
        Deny = 1
    End Enum

    ''' <summary>
    ''' An hour that has already ended may be edited only after the user confirms (promptUser);
    ''' without a prompt it is refused
    ''' </summary>
    Public Shared Function CanEditHourResult(log As ILog, hourUtc As Date, promptUser As Boolean) As CanEditHourResultEnum
        If log Is Nothing Then Return CanEditHourResultEnum.NoLog
        Dim hourStartUtc As Date = New Date(hourUtc.Year, hourUtc.Month, hourUtc.Day, hourUtc.Hour, 0, 0, DateTimeKind.Utc)
        If hourStartUtc.AddHours(1) > Date.UtcNow Then Return CanEditHourResultEnum.Yes
        If Not promptUser Then Return CanEditHourResultEnum.HourHasEnded
        If MessageBox.Show($"The hour starting {hourStartUtc.ToLocalTime:g} has already been played." & vbCrLf & vbCrLf & "Do you want to change it?",
                           GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Return CanEditHourResultEnum.Yes
        End If
        Return CanEditHourResultEnum.Cancelled
    End Function

    ''' <summary>
    ''' A log item may be changed when it is not locked, playing or played, and (with checkHour)
    ''' its hour may be edited
    ''' </summary>
    Public Shared Function IsLogItemEditable(logItem As LogItem, log As ILog, Optional checkHour As Boolean = False, Optional silentMode As Boolean = False) As Boolean
        If logItem Is Nothing OrElse log Is Nothing Then Return False
        If MyriadLog.IsItemLocked(logItem, False, silentMode) Then Return False
        If (logItem.ItemStatus And LogItemStatusEnum.Played) <> 0 Then Return False
        If checkHour Then
            Return CanEditHourResult(log, logItem.SequenceBaseDateTimeUtc, Not silentMode) = CanEditHourResultEnum.Yes
        End If
        Return True
    End Function

#End Region

#Region "Clipboard"

    ''' <summary>
    ''' The log items copied in a log view, to paste into a log
    ''' </summary>
    Public Class MyriadClipboard
        Private ReadOnly _Lock As New Object
        Private _LogItems As LogItems

        Public Sub SetLogItems(items As LogItems)
            SyncLock _Lock
                _LogItems = items
            End SyncLock
        End Sub

        ''' <summary>The items copied, or Nothing when none are held</summary>
        Public Function GetLogItems() As LogItems
            SyncLock _Lock
                Return _LogItems
            End SyncLock
        End Function

        Public ReadOnly Property HasLogItems As Boolean
            Get
                SyncLock _Lock
                    Return _LogItems IsNot Nothing AndAlso _LogItems.Count > 0
                End SyncLock
            End Get
        End Property

        Public Sub ClearData()
            SetLogItems(Nothing)
        End Sub
    End Class

    Public Shared ReadOnly Property Clipboard As New MyriadClipboard

#End Region

#Region "View items"

    ''' <summary>
    ''' A view item for a log item, filled from the database (categories, colours)
    ''' </summary>
    Public Shared Function GetNewViewItem(database As MyriadDatabaseBase, itemTypeDetails As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass), logItem As LogItem, attributesStationId As Integer) As QaeLogItemViewModel
        Dim viewItem As QaeLogItemViewModel = GetNewEmptyViewItem(itemTypeDetails)
        viewItem.LogItem = logItem
        DbCoreShared.SetLogItemViewModelFromDatabase(viewItem, database, attributesStationId)
        Return viewItem
    End Function

    ''' <summary>
    ''' A view item for a QAE item and its log item
    ''' </summary>
    Public Shared Function GetNewViewItem(database As MyriadDatabaseBase, itemTypeDetails As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass), qaeItem As QaeBaseItem, attributesStationId As Integer) As QaeLogItemViewModel
        Dim viewItem As QaeLogItemViewModel = GetNewEmptyViewItem(itemTypeDetails)
        viewItem.SetQaeAndLogItem(qaeItem)
        DbCoreShared.SetLogItemViewModelFromDatabase(viewItem, database, attributesStationId)
        Return viewItem
    End Function

    Public Shared Function GetNewEmptyViewItem(itemTypeDetails As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)) As QaeLogItemViewModel
        Return New QaeLogItemViewModel(itemTypeDetails)
    End Function

#End Region

#Region "Library"

    ''' <summary>
    ''' What a library browse looks for and starts with (MediaLibraryWindow.ShowDialog applies it)
    ''' </summary>
    Public Class BrowseForLibraryItemParams
        Public Property StationId As Integer
        ''' <summary>The log item being replaced (its warnings are not counted against itself)</summary>
        Public Property IgnoreLogReference As Integer
        ''' <summary>When the item will play, for the scheduling warnings</summary>
        Public Property LogItemDateTimeLocal As Date
        Public Property MyriadItemType As MyriadItemTypes?
        Public Property RequiredContentType As MediaItem.ContentTypesEnum?
        Public Property RequiredAttributes As New List(Of StationAttribute)
        Public Property DefaultSelectedAttribute As StationAttribute
        Public Property SearchText As String = ""
        Public Property UseOrderByMostRested As Boolean
        Public Property LibraryTilePreferences As MediaLibraryTilePreferences

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A browse for an item to replace this log item
        ''' </summary>
        Public Sub New(logItemToReplace As LogItem)
            If logItemToReplace Is Nothing Then Return
            IgnoreLogReference = logItemToReplace.Reference
            MyriadItemType = logItemToReplace.ItemType
        End Sub
    End Class

    ''' <summary>
    ''' Lets the user pick a media item in the library window; Nothing when cancelled
    ''' </summary>
    Public Shared Async Function BrowseForLibraryItemAsync(owner As FrameworkElement, database As MyriadDatabaseBase, currentUser As MyriadUser, mediaEngine As MediaEngine,
                                                           qae As QaeBase, appCallback As IAppCallback, stationRecentInfo As Stations.StationRecentInformation,
                                                           params As BrowseForLibraryItemParams) As Task(Of MediaItem)
        If database Is Nothing OrElse params Is Nothing Then Return Nothing
        Dim window As New MediaLibraryWindow(database, currentUser, mediaEngine, qae, appCallback, params.StationId, stationRecentInfo) With {.Owner = Window.GetWindow(owner)}
        If window.ShowDialog(params) <> True OrElse window.DialogResultMediaId <= 0 Then Return Nothing
        Dim mediaId As Integer = window.DialogResultMediaId
        Return Await Task.Run(Function() database.MediaBasic.ReadItem(mediaId, MediaItem.AdditionalInfoEnum.All, True, True))
    End Function

#End Region

#Region "Quick cue"

    ''' <summary>
    ''' Cues a media item on a free player for its type and, in Play mode, plays it; Nothing when
    ''' no player could take it
    ''' </summary>
    Public Shared Async Function QuickCueMediaItemAsync(mediaItem As MediaItem, playMode As QuickPlayMediaModeEnum, source As MediaEngCoreShared.PlayMediaSourceEnum,
                                                        itemType As PlayerOrderSettings.ItemTypesEnum, mediaEngine As MediaEngine, database As MyriadDatabaseBase,
                                                        silentMode As Boolean) As Task(Of MediaPlayerBase)
        If mediaItem Is Nothing OrElse mediaEngine Is Nothing Then Return Nothing
        Dim player As MediaPlayerBase = mediaEngine.GetAvailablePlayerByItemType(mediaItem.EffectiveContentType, itemType)
        If player Is Nothing Then
            If Not silentMode Then MessageBox.Show("There are no empty Players available to use", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return Nothing
        End If
        If Not Await player.CueItemAsync(mediaItem, New MediaPlayerBase.ItemParams(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User, source)) Then Return Nothing
        If playMode = QuickPlayMediaModeEnum.Play Then
            Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
        End If
        Return player
    End Function

#End Region

#Region "Media packs"

    ''' <summary>
    ''' A line of a media pack's contents file
    ''' </summary>
    Public Class MediaPackContentsItem
        Public ReadOnly Property FileTitle As String
        Public ReadOnly Property ItemType As MyriadItemTypes
        Public ReadOnly Property IsSweeper As Boolean

        Public Sub New(fileTitle As String, itemType As MyriadItemTypes, isSweeper As Boolean)
            Me.FileTitle = fileTitle
            Me.ItemType = itemType
            Me.IsSweeper = isSweeper
        End Sub
    End Class

    ''' <summary>
    ''' Writes the contents file of an exported media pack: a CSV header, then one line an item
    ''' (file, item type, sweeper)
    ''' </summary>
    Public Shared Async Function WriteMediaPackContentsAsync(filename As String, contents As List(Of MediaPackContentsItem), silentMode As Boolean) As Task(Of Boolean)
        Try
            Using writer As New StreamWriter(filename, False, Encoding.UTF8)
                Using csv As New CsvHelper.CsvWriter(writer, New CsvHelper.Configuration.CsvConfiguration(Globalization.CultureInfo.InvariantCulture))
                    For Each field In {"File", "ItemType", "IsSweeper"}
                        csv.WriteField(field)
                    Next
                    Await csv.NextRecordAsync()
                    For Each item In contents
                        csv.WriteField(item.FileTitle)
                        csv.WriteField(item.ItemType.ToString())
                        csv.WriteField(item.IsSweeper.ToString())
                        Await csv.NextRecordAsync()
                    Next
                End Using
            End Using
            Return True
        Catch ex As Exception
            ReportError($"writing the media pack contents file '{filename}'", ex, silentMode)
            Return False
        End Try
    End Function

#End Region

#Region "Hardware lines"

    ''' <summary>
    ''' Lets the user pick a line of the required type and the state to set it to; False when
    ''' cancelled or no hardware is connected
    ''' </summary>
    Public Shared Function SelectHardwareLine(owner As FrameworkElement, database As MyriadDatabaseBase, hardwareManager As HardwareManagerBase, currentUser As MyriadUser,
                                              params As SelectHardwareLineWindow.HardwareLineParams) As Boolean
        If hardwareManager Is Nothing OrElse params Is Nothing Then Return False
        Dim window As New SelectHardwareLineWindow(hardwareManager, params) With {.Owner = Window.GetWindow(owner)}
        Return window.ShowDialog() = True
    End Function

#End Region

End Class
