' Holds a station's database and id, offers a blocking entry point for auto-scheduling, and turns
' saved scheduling presets into run parameters. A preset is read as JSON from the shared playout
' log's station settings by LoadScheduleLogSettingsPreset. SetParamsFromSchedulePreset can force
' songs and links on before passing the settings to SetParamsFromScheduleSettings. That method
' builds ordered song and link category task lists from the station's category attributes and sets
' the bypass and advert-merge flags on the params. Nested types carry the run parameters, the run
' result, pre-schedule check answers and per-hour working state.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Transactions
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.Common5.FileAndFolderIO
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.ClipEntry
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Types
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Scheduling
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json


''' <summary>
''' Class AutoSchedule (auto-scheduling)
''' </summary>
Partial Public Class AutoSchedule

    Private ReadOnly _ObjectWatcher As New ObjectWatcher(Me)

    ''' <summary>
    ''' Code outside the class cannot create an instance without supplying a database and a station
    ''' id.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(database As MyriadDatabase, stationId As Integer)
        MyriadDatabase = database
        Me.StationId = stationId
    End Sub

    ''' <summary>
    ''' The parent myriad database.
    ''' </summary>
    Public MyriadDatabase As MyriadDatabase

    ''' <summary>
    ''' Selects which station's shared playout log supplies the presets and attribute ids.
    ''' </summary>
    Public StationId As Integer

    ''' <summary>
    ''' Blocks the caller until AutoScheduleAsync finishes. GetAwaiter().GetResult() rethrows the
    ''' task's exception directly rather than wrapped in an AggregateException.
    ''' </summary>
    Public Function AutoSchedule(params As AutoScheduleParams) As AutoScheduleResult
        Return AutoScheduleAsync(params).GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Returns Nothing both when the station has no shared log and when deserialization throws, so
    ''' callers cannot tell a missing log from a malformed preset.
    ''' </summary>
    Public Function LoadScheduleLogSettingsPreset(presetName As String) As ScheduleLogSettings

        Dim schedulingLog As MyriadLog = MyriadDatabase.GetSharedPlayoutLog(Me.StationId, True)

        If schedulingLog Is Nothing Then Return Nothing

        ' The setting key is built from the preset name, e.g. "(Default)" gives
        ' "SchedulingPreset.(Default)".
        Dim settingsString As String = schedulingLog.StationSettings($"SchedulingPreset.{presetName}", "")

        Try

            ' DefaultValueHandling.Include makes JSON values equal to a member's default still get
            ' assigned rather than skipped.
            Return JsonConvert.DeserializeObject(Of ScheduleLogSettings)(settingsString, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Include})

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Sets parameters for a default schedule, based on the most recent Schedule Preset on the station.
    ''' </summary>
    Public Sub SetParamsFromDefaultSchedulePreset(params As AutoScheduleParams, setAllSongsLinksActive As Boolean)
        SetParamsFromSchedulePreset(params, "(Default)", setAllSongsLinksActive)
    End Sub

    ''' <summary>
    ''' When setAllSongsLinksActive is set, the loaded settings object is changed so songs and links
    ''' are both scheduled. The flag is also passed on so every matched category is marked active.
    ''' An unknown preset leaves params unchanged.
    ''' </summary>
    Public Sub SetParamsFromSchedulePreset(params As AutoScheduleParams, presetName As String, setAllSongsLinksActive As Boolean)

        Dim schSettings As ScheduleLogSettings = LoadScheduleLogSettingsPreset(presetName)
        If schSettings IsNot Nothing Then
            If setAllSongsLinksActive Then
                schSettings.ScheduleSongs = True
                schSettings.ScheduleLinks = True
            End If
            SetParamsFromScheduleSettings(params, schSettings, setAllSongsLinksActive)
        End If

    End Sub

    ''' <summary>
    ''' Returns silently without touching params if there is no shared log, no params or no
    ''' settings.
    ''' </summary>
    Public Sub SetParamsFromScheduleSettings(params As AutoScheduleParams, schSettings As ScheduleLogSettings, setAllSongsLinksActive As Boolean)

        Dim schedulingLog As MyriadLog = MyriadDatabase.GetSharedPlayoutLog(Me.StationId, True)
        If schedulingLog Is Nothing Then Return

        If params Is Nothing Then Return
        If schSettings Is Nothing Then Return

        ' The log's attribute station id is mapped through GetStationAttributesId before
        ' categories are fetched.
        Dim stationAttributeId As Integer = schedulingLog.AttributesStationId

        With schSettings
            If setAllSongsLinksActive Or .ScheduleSongs Then
                Dim song_logAttributes As List(Of StationAttribute) = MyriadDatabase.GetStationAttributes(MyriadDatabase.GetStationAttributesId(stationAttributeId), MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Categories)
                If song_logAttributes IsNot Nothing Then
                    ' Begins with every song category sorted by AttributeNumber, each created
                    ' active.
                    Dim song_tasks As List(Of ScheduleLogParams.CategoryDisplayTask) =
                            (From cat As StationAttribute In song_logAttributes
                            Order By cat.AttributeNumber
                            Select New ScheduleLogParams.CategoryDisplayTask(cat, True)).ToList

                    ' Preset entries come first, in preset order. Each match is removed from
                    ' song_tasks, so an unknown or repeated category number finds nothing and is
                    ' skipped. Categories 1,2,3,4 with preset order 3,1,9,3 give 3,1, then the
                    ' leftovers 2,4 appended still active.
                    Dim song_taskOrder As New List(Of ScheduleLogParams.CategoryDisplayTask)
                    If .SongCategoryOrder IsNot Nothing Then
                        For Each songSetting As ScheduleLogSettings.ScheduleCategorySettings In schSettings.SongCategoryOrder
                            Dim task As ScheduleLogParams.CategoryDisplayTask = song_tasks.FirstOrDefault(Function(a As ScheduleLogParams.CategoryDisplayTask) a.StationAttribute.AttributeNumber = songSetting.CategoryNumber)
                            If task IsNot Nothing Then
                                ' A matched category keeps the preset's active state unless the
                                ' caller forced all active.
                                task.IsActive = setAllSongsLinksActive OrElse songSetting.IsActive
                                song_tasks.Remove(task)
                                song_taskOrder.Add(task)
                            End If
                        Next
                    End If
                    If song_tasks.Count > 0 Then
                        song_taskOrder.AddRange(song_tasks)
                    End If
                    ' Assigned only when attributes were found. Otherwise the order already on
                    ' params is left as it was.
                    params.SongCategoryScheduleOrder = song_taskOrder
                End If
            Else
                ' Sets the bypass flag but never clears it, so a True value already on params
                ' stays True even when songs are scheduled.
                params.BypassSongScheduling = True
            End If
            If setAllSongsLinksActive Or .ScheduleLinks Then
                ' Mirrors the song branch for link categories, with the same ordering, leftover
                ' and bypass rules.
                Dim link_logAttributes As List(Of StationAttribute) = MyriadDatabase.GetStationAttributes(MyriadDatabase.GetStationAttributesId(stationAttributeId), MediaItemTypes.Link, AttributeTypeInfo.AttributesTypeEnum.Categories)
                If link_logAttributes IsNot Nothing Then
                    Dim link_tasks As List(Of ScheduleLogParams.CategoryDisplayTask) =
                            (From cat As StationAttribute In link_logAttributes
                            Order By cat.AttributeNumber
                            Select New ScheduleLogParams.CategoryDisplayTask(cat, True)).ToList

                    Dim link_taskOrder As New List(Of ScheduleLogParams.CategoryDisplayTask)
                    If .LinkCategoryOrder IsNot Nothing Then
                        For Each linkSetting As ScheduleLogSettings.ScheduleCategorySettings In schSettings.LinkCategoryOrder
                            Dim task As ScheduleLogParams.CategoryDisplayTask = link_tasks.FirstOrDefault(Function(a As ScheduleLogParams.CategoryDisplayTask) a.StationAttribute.AttributeNumber = linkSetting.CategoryNumber)
                            If task IsNot Nothing Then
                                task.IsActive = setAllSongsLinksActive OrElse linkSetting.IsActive
                                link_tasks.Remove(task)
                                link_taskOrder.Add(task)
                            End If
                        Next
                    End If
                    If link_tasks.Count > 0 Then
                        link_taskOrder.AddRange(link_tasks)
                    End If
                    params.LinkCategoryScheduleOrder = link_taskOrder
                End If
            Else
                params.BypassLinkScheduling = True
            End If
            ' Always overwrites TryAdvertMerge, replacing its default of True with the preset's
            ' advert choice.
            If .ScheduleAdverts Then
                params.TryAdvertMerge = True
            Else
                params.TryAdvertMerge = False
            End If

        End With

    End Sub

    ''' <summary>
    ''' Result of a check before scheduling. It carries the hours that need a clock choice and the
    ''' hours that need a year choice.
    ''' </summary>
    Public Class PreScheduleCheckResult
        Inherits ResultBase

        Public Sub New()

        End Sub

        Public Sub New(failMessage As String)
            ' Passes Nothing as the second base argument, alongside the failure message.
            MyBase.New(failMessage, Nothing)
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

        Public Property AskForClockForHours As New List(Of DateTime)
        Public Property AskForClockYear As New List(Of DateTime)
    End Class

    ''' <summary>
    ''' Working state for one hour during a run: its UTC start, clock, log items, chosen year, and
    ''' whether it needs work or is new.
    ''' </summary>
    Private Class SchedulingHour

        Public HourDateTimeUtc As DateTime
        Public Clock As Clock
        Public LogItems As LogItems
        Public SelectedAskedYear As Short?
        Public NeedsWork As Boolean
        Public IsNew As Boolean

    End Class

    ''' <summary>
    ''' Parameters for an auto-scheduling run.
    ''' </summary>
    Public Class AutoScheduleParams

        ''' <summary>
        ''' Fields marked JsonIgnore hold runtime objects such as senders, callbacks, progress and
        ''' cursors. They are left out when the params are serialized to JSON.
        ''' </summary>
        <JsonIgnore()>
        Public Sender As Object

        <JsonIgnore>
        Public QAEState As QaeState

        Public Property FirstHourUtc As DateTime

        Public Property LastHourUtc As DateTime
        Public Property EmergencySchedule As Boolean

        <JsonIgnore()>
        Public AppCallback As IAppCallback

        ''' <summary>
        ''' Defaults let a run purge, schedule the main log and try each content source unless a
        ''' caller or preset turns them off.
        ''' </summary>
        Public Property AutoPurge As Boolean = True
        Public Property SilentMode As Boolean

        Public Property ScheduleMainLog As Boolean = True

        Public Property TryCopyFromParent As Boolean = True
        Public Property TryLogImport As Boolean = True
        Public Property TryMyriadSchedule As Boolean = True
        Public Property ExistingHourContentsDuration As TimeSpan = TimeSpan.Zero

        Public Property TryAdvertMerge As Boolean = True
        Public Property ForceAdvertMerge As Boolean = False

        ''' <summary>
        ''' Answers keyed by hour. They pair with the AskForClockForHours and AskForClockYear lists
        ''' of PreScheduleCheckResult.
        ''' </summary>
        Public Property AskForClockForHoursAnswers As Dictionary(Of DateTime, Integer)
        Public Property AskForClockYearAnswers As Dictionary(Of DateTime, Integer)

        <JsonIgnore>
        Public Progress As ProgressClass

        <JsonIgnore>
        Public WaitCursor As WaitCursor

        Public Enum ReasonEnum As Integer
            StartingEmptyLog
            EmergencyEndOfLog
            UserAskedToFill
            RemoteUserAskedToFill
            CommandLineUtility
            Command
            ScheduleAhead
            RemoteScheduleAhead
            UserFixErrors
            RemoteUserFixErrors
            ManualAutoSchedule
            TestingAutoSchedule
            Request
            Schedule
        End Enum

        Public Property Reason As ReasonEnum

        Public Sub New()

        End Sub

        Public Sub New(sender As Object, firstHourUtc As DateTime, lastHourUtc As DateTime, reason As ReasonEnum, qaeState As QaeState, waitCursor As WaitCursor)
            Me.Sender = sender
            Me.FirstHourUtc = firstHourUtc
            Me.LastHourUtc = lastHourUtc
            Me.Reason = reason
            Me.QAEState = qaeState
            Me.WaitCursor = waitCursor
        End Sub

        <JsonIgnore>
        Public Property CurrentUser As MyriadUser
        <JsonIgnore>
        Public CreateScheduleTemplateProgress As ProgressItem

        ''' <summary>
        ''' Filled by SetParamsFromScheduleSettings with preset-ordered category tasks. Each task's
        ''' IsActive marks whether that category is scheduled.
        ''' </summary>
        Public Property SongCategoryScheduleOrder As List(Of ScheduleLogParams.CategoryDisplayTask)
        Public Property LinkCategoryScheduleOrder As List(Of ScheduleLogParams.CategoryDisplayTask)

        Public Property BypassSongScheduling As Boolean
        Public Property BypassLinkScheduling As Boolean

        <JsonIgnore>
        Public MergeAdvertsProgress As ProgressItem

    End Class

    ''' <summary>
    ''' A default instance has SchedulingResult False and no reason.
    ''' </summary>
    Public Structure AutoScheduleResult
        Public Sub New(newResult As Boolean)
            Me.SchedulingResult = newResult
        End Sub

        Public Sub New(newResult As Boolean, failureReason As String)
            Me.SchedulingResult = newResult
            Me.FailureReason = failureReason
        End Sub

        Public Property SchedulingResult As Boolean
        Public Property FailureReason As String

        Public Overrides Function ToString() As String

            If SchedulingResult Then
                Return "OK"
            Else
                ' VB string comparison treats Nothing as empty, so a missing or empty reason adds
                ' no suffix. False with reason "No clock" gives "Result: Failed, Reason: No
                ' clock".
                Return "Result: Failed" & If(FailureReason > "", ", Reason: " & FailureReason, "")
            End If

        End Function
    End Structure

End Class
