' Runs one background job for a station over a span of whole hours: it either runs the advert
' scheduler or merges imported advert logs into the station's shared playout log. Preparation
' checks the parameters, snaps the span to whole hours, loads the shared log and picks a work mode
' from the station's settings. The work step then acts on that mode using the objects stored
' during preparation, so preparation must run first. Outcomes are written to TaskResult and
' reported through SetStatus.
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadDatabaseCore5.MediaItems
Imports GaldeLio.MyriadDatabaseCore5.MediaItems.COn
Imports GaldeLio.MyriadDatabaseCore5.Playout.Processing
Imports GaldeLio.MyriadDatabaseCore5.Sport

Namespace MyriadTasks

    Public Class ScheduleAdvertsMyriadTask
        Inherits MyriadTaskBase

#Region "Task Params"

        Public Overrides Property [Params]() As MyriadTaskParamsBase
            Get
                Return _Params
            End Get
            Set(value As MyriadTaskParamsBase)
                ' A change notification is raised only when nothing was stored yet or the new
                ' value is not Equal to the current one.
                If (_Params Is Nothing) OrElse Not _Params.Equals(value) Then
                    _Params = value
                    NotifyPropertyChanged("Params")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Typed as the schedule parameters and set from the validated input in DoPrepareWorkAsync;
        ''' the work step and the metrics read it afterwards.
        ''' </summary>
        Private _Params As ScheduleAdvertsTaskParams

        Public Sub New()
            Title = "Scheduling Adverts"
            CanBeCancelled = False
        End Sub

        Public Sub New(creator As MyriadUser, database As MyriadDatabase)
            MyBase.New(creator, database)
            Title = "Scheduling Adverts"
            CanBeCancelled = False
        End Sub

        Public Class ScheduleAdvertsTaskParams
            Inherits MyriadTaskParamsBase

            Public StationId As Integer
            ''' <summary>
            ''' Preparation moves this down to the start of its hour, so 10:37:12 becomes 10:00:00.
            ''' </summary>
            Public Property FirstHourUtc As Date
            ''' <summary>
            ''' Preparation moves this to the last second of its hour, so 14:05:00 becomes 14:59:59.
            ''' </summary>
            Public Property LastHourUtc As Date

            Public Property CreateLogFiles As Boolean = True
            Public Property MergeIntoScheduleLog As Boolean = True

        End Class

#End Region

#Region "Preparing the work"

        ''' <summary>
        ''' Preparation awaits nothing real, so it completes synchronously.
        ''' </summary>
        Public Overrides ReadOnly Property PrepareTaskIsSynchronous As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Async Function DoPrepareWorkAsync(params As MyriadTaskParamsBase) As Task(Of BooleanResult)
            Try
                ' A Nothing result means the supplied parameters could not be used, and that is
                ' reported as a fault.
                _Params = EnsureParamsValid(Of ScheduleAdvertsTaskParams)(params)
                If _Params Is Nothing Then
                    TaskResult = New BooleanResult(False) With {.FailMessage = "No ScheduleAdverts Params object"}
                    SetStatus(TaskStatusEnum.Faulted)
                    Return TaskResult
                End If

                If MyriadDatabase Is Nothing Then
                    TaskResult = New BooleanResult(False) With {.FailMessage = "No Myriad database object"}
                    SetStatus(TaskStatusEnum.Faulted)
                    Return TaskResult
                End If
                ' params1 refers to the same object as _Params, so the rounding below changes the
                ' stored parameters in place.
                Dim params1 = _Params

                ' ensure the times are rounded to the start of that hour
                params1.FirstHourUtc = New DateTime(params1.FirstHourUtc.Year, params1.FirstHourUtc.Month, params1.FirstHourUtc.Day, params1.FirstHourUtc.Hour, 0, 0, DateTimeKind.Utc)
                ' ensure the times are rounded to the end of that hour
                params1.LastHourUtc = New DateTime(params1.LastHourUtc.Year, params1.LastHourUtc.Month, params1.LastHourUtc.Day, params1.LastHourUtc.Hour, 59, 59, DateTimeKind.Utc)


                _SharedLog = MyriadDatabase.GetSharedPlayoutLog(_Params.StationId, True)
                If _SharedLog Is Nothing Then
                    TaskResult = New BooleanResult(False) With {.FailMessage = "Station could not be found in the database"}
                    Return TaskResult
                End If

                Title = "Scheduling Adverts"

                ' The scheduler parameters are built in both modes because the subtitle uses their
                ' local start and end hours.
                Dim scheduleParams = New AdvertScheduleParams(_Params.FirstHourUtc, _Params.LastHourUtc, _Params.StationId)
                With scheduleParams
                    SubTitle = $"{ToShortDateTimeString(.FirstHourToScheduleLocal)} to {ToShortDateTimeString(.LastHourToScheduleLocal)}"
                End With

                ' When both scheduling and log import are enabled, scheduling wins.
                If _SharedLog.StationSettings.Scheduling.ScheduleAdverts Then
                    _WorkMode = WorkModeEnum.ScheduleAdverts

                    ' The scheduler shares this task's Progress reporter, so its progress shows on
                    ' the task.
                    _AdvertScheduler = New AdvertScheduler(MyriadDatabase, scheduleParams) With {
                    .Progress = Progress
                    }
                ElseIf _SharedLog.StationSettings.AdvertLogs.IsImportEnabled Then
                    _WorkMode = WorkModeEnum.ImportAdverts
                    Title = "Importing adverts logs"
                Else
                    TaskResult = New BooleanResult(False) With {.FailMessage = "Scheduling adverts and importing logs are both disabled in this station"}
                    SetStatus(TaskStatusEnum.Faulted)
                    Return TaskResult
                End If

                SetStatus(TaskStatusEnum.Prepared)
                ' Awaiting an already-completed task keeps this an Async function while it still
                ' finishes synchronously.
                Await Task.CompletedTask
                Return BooleanResult.TrueResult

            Catch ex As Exception
                ' On an exception, only the returned result carries the error; TaskResult and
                ' status are left as they were.
                Return New BooleanResult(ex)
            End Try
        End Function

        Private Enum WorkModeEnum
            ScheduleAdverts
            ImportAdverts
        End Enum
        Private _WorkMode As WorkModeEnum
        Private _SharedLog As MyriadLog
        Private _AdvertScheduler As AdvertScheduler

#End Region

#Region "Doing the work"

        Protected Overrides Async Function DoTaskWorkAsync() As Task(Of BooleanResult)
            Try
                If MyriadDatabase Is Nothing Then
                    Return New BooleanResult(False) With {.FailMessage = "No Myriad database object"}
                End If

                ' Case Else handles ImportAdverts, the only other mode that preparation can set.
                Select Case _WorkMode
                    Case WorkModeEnum.ScheduleAdverts
                        If _AdvertScheduler Is Nothing Then
                            Return New BooleanResult(False, "ScheduleAdverts is not prepared")
                        End If
                        SetStatus(TaskStatusEnum.Running)
                        ' The scheduler's result is tested directly as a condition and is also
                        ' wrapped into TaskResult for callers.
                        Dim schedulerResult = Await _AdvertScheduler.ScheduleAdvertsAsync(True)
                        If schedulerResult Then
                            TaskResult = New BooleanResult(schedulerResult)
                            SetStatus(TaskStatusEnum.Finished)
                            ' The caller gets the shared true result, while TaskResult keeps the
                            ' result built from the scheduler's outcome.
                            Return BooleanResult.TrueResult
                        Else
                            TaskResult = New BooleanResult(schedulerResult)
                            SetStatus(TaskStatusEnum.Faulted)
                            Return TaskResult
                        End If

                    Case Else

                        If _SharedLog Is Nothing Then
                            Return New BooleanResult(False, "ScheduleAdverts is not prepared")
                        End If
                        SetStatus(TaskStatusEnum.Running)
                        ' The merge covers the rounded hour span of the parameters and runs on
                        ' behalf of this task's user. OverWriteExistingBreaks is False so that
                        ' breaks already in the log are kept.
                        Dim importParams As New MyriadLog.MergeAdvertLogsParams(_Params.FirstHourUtc, _Params.LastHourUtc, True, MyriadUser, AutoSchedule.AutoScheduleParams.ReasonEnum.RemoteUserAskedToFill) With {
                    .OverWriteExistingBreaks = False
                    }
                        ' With ProgressActionOnly, the merge reports through the task's Progress
                        ' reporter.
                        Dim importResult = Await _SharedLog.MergeAdvertLogAsync(importParams, MyriadLog.ImportLogReportingEnum.ProgressActionOnly, Progress)
                        If importResult.Success Then
                            ' TaskResult holds the full merge result on both success and failure,
                            ' so its details stay available even though only a Boolean is
                            ' returned.
                            TaskResult = New ObjectResult(Of MyriadLog.MergeAdvertLogResult)(importResult)
                            SetStatus(TaskStatusEnum.Finished)
                            Return BooleanResult.TrueResult
                        Else
                            TaskResult = New ObjectResult(Of MyriadLog.MergeAdvertLogResult)(importResult)
                            SetStatus(TaskStatusEnum.Faulted)
                            Return BooleanResult.FalseResult
                        End If
                End Select

            Catch ex As Exception
                ' Unlike the exception path in preparation, this path records the error in
                ' TaskResult and in the status.
                TaskResult = New BooleanResult(ex)
                SetStatusWithException(TaskStatusEnum.Faulted, ex)
                Return New BooleanResult(ex)
            End Try

        End Function

        Protected Overrides Sub PopulateMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
            If _Params IsNot Nothing Then
                Try

                    ' The rounded span runs from the start of the first hour to the last second of
                    ' the final hour. For example, 10:00:00 to 13:59:59 gives about 3.9997 hours,
                    ' which rounds to 4.
                    Dim numHours = Math.Round((_Params.LastHourUtc - _Params.FirstHourUtc).TotalHours, 0)
                    metrics("numberHours") = numHours

                Catch ex As Exception
                End Try
            End If
        End Sub
#End Region

    End Class

End Namespace
