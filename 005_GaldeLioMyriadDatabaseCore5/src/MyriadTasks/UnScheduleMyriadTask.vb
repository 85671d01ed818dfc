' Runs unscheduling for one station over an hour range as a task. DoPrepareWorkAsync checks the
' params, widens the range to whole UTC hours, sets the subtitle and builds an UnScheduler tied to
' the station and the current user. DoTaskWorkAsync runs that UnScheduler and stores its result.
' _Params and _UnScheduler are shared between the two steps, so prepare must come first; otherwise
' the work step returns a "not prepared" failure. Status moves Prepared, then Running, then
' Finished or Faulted.
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Scheduling

Namespace MyriadTasks
''' <summary>
''' Task to manage the execution of unscheduling using UnScheduler
''' </summary>
Public Class UnScheduleMyriadTask
    Inherits MyriadTaskBase

#Region "Inner class : UnScheduleTaskParams" 'this class contains the params for this task ------------------------------------

    ''' <summary>
    ''' Params class : creates the UnScheduleTaskParams object  - which identifies the station and the UnScheduleParams object
    ''' </summary>
    Public Class UnScheduleTaskParams
        Inherits MyriadTaskParamsBase

        ''' <summary>
        ''' Given to the UnScheduler constructor in prepare to pick the station.
        ''' </summary>
        Public StationId As Integer
        ''' <summary>
        ''' Changed in place during prepare: silent mode, progress sink and hour-aligned bounds are
        ''' written back.
        ''' </summary>
        Public USParams As UnScheduleParams

        Public Sub New() : End Sub
    End Class
#End Region

#Region "Class level declarations" '--------------------------------------------------------------------------------------------

    Private _Params As UnScheduleTaskParams
    ''' <summary>
    ''' Stays Nothing until prepare succeeds; the work step checks this to refuse running
    ''' unprepared.
    ''' </summary>
    Private _UnScheduler As UnScheduler

#End Region

#Region "Constructors" '-------------------------------------------------------------------------------------------------


    Public Sub New()
        Title = "Un-scheduling"
        CanBeCancelled = False
    End Sub


    Public Sub New(creator As MyriadUser, database As MyriadDatabase)
        MyBase.New(creator, database)
        Title = "Un-scheduling"
        CanBeCancelled = False
    End Sub

#End Region

#Region "Props" '---------------------------------------------------------------------------------------------------------------

    Public Overrides Property Params As MyriadTaskParamsBase
        Get
            Return _Params
        End Get
        Set(value As MyriadTaskParamsBase)
            ' CType throws InvalidCastException if value belongs to another task type.
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = CType(value, UnScheduleTaskParams)
                NotifyPropertyChanged("Params")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Never reassigned in this class, so prepare always reports itself as synchronous.
    ''' </summary>
    Private _PrepareTaskIsSynchronous As Boolean = True
    Public Overrides ReadOnly Property PrepareTaskIsSynchronous As Boolean
        Get
            Return _PrepareTaskIsSynchronous
        End Get
    End Property

    Protected Overrides Sub PopulateMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        If _Params IsNot Nothing AndAlso _Params.USParams IsNot Nothing Then
            Try
                ' For 00:00:00 to 05:59:59 the span is 5.9997 hours, which rounds to 6. Errors are
                ' swallowed so that metrics never fail the task.
                metrics("numberHours") = Math.Round((_Params.USParams.LastHourUtc - _Params.USParams.FirstHourUtc).TotalHours, 0)
            Catch ex As Exception
                'Swallow...
            End Try
        End If
    End Sub
#End Region

#Region "Prepare Work for the task - sets up params/object/opening data source connection" '------------------------------------

    Protected Overrides Async Function DoPrepareWorkAsync(params As MyriadTaskParamsBase) As Task(Of BooleanResult)
        Try
            ' Any throw here is caught below and returned as a failed result.
            _Params = EnsureParamsValid(Of UnScheduleTaskParams)(params)

            If _Params.USParams Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No AutoSchedule Params object"}
            If MyriadDatabase Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Myriad database object"}

            With _Params.USParams
                .SilentMode = True
                ' Sends unscheduling progress to this task's progress reporting.
                .Progress = Progress
                ' Drops minutes and seconds, so 14:30 becomes 14:00:00. The parts are relabelled
                ' as UTC without conversion.
                .FirstHourUtc = New DateTime(.FirstHourUtc.Year, .FirstHourUtc.Month, .FirstHourUtc.Day, .FirstHourUtc.Hour, 0, 0, DateTimeKind.Utc)
                ' Pushes to the last second of the hour, so 16:05 becomes 16:59:59 and that hour
                ' is covered.
                .LastHourUtc = New DateTime(.LastHourUtc.Year, .LastHourUtc.Month, .LastHourUtc.Day, .LastHourUtc.Hour, 59, 59, DateTimeKind.Utc)

                Title = "Un-scheduling"
                ' Converted to local time only for the display subtitle.
                SubTitle = $"{ModGeneral.ToShortDateTimeString(.FirstHourUtc.ToLocalTime)} to {ModGeneral.ToShortDateTimeString(.LastHourUtc.ToLocalTime)}"
            End With

            ' Unlike scheduling, the UnScheduler also receives the task's MyriadUser.
            _UnScheduler = New UnScheduler(MyriadDatabase, _Params.StationId, MyriadUser)

            SetStatus(TaskStatusEnum.Prepared)

            ' Nothing is actually awaited, so prepare finishes synchronously.
            Await Task.CompletedTask

            Return BooleanResult.TrueResult

        Catch ex As Exception
            ' A prepare failure does not change the task status; only the returned result reports
            ' it.
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region

#Region "Task work method" '----------------------------------------------------------------------------------------------------

    Protected Overrides Async Function DoTaskWorkAsync() As Task(Of BooleanResult)
        Try
            If MyriadDatabase Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Myriad database object"}
            ' Guards against running when prepare was skipped or failed.
            If _UnScheduler Is Nothing Then Return New BooleanResult(False, "AutoSchedule is not prepared")

            SetStatus(TaskStatusEnum.Running)

            Dim result = Await _UnScheduler.UnScheduleAsync(_Params.USParams)

            ' The result is stored in TaskResult on both branches, so a failure reason remains
            ' inspectable.
            If result.UnSchedulingResult Then
                TaskResult = New ObjectResult(Of UnScheduleResult)(result)
                SetStatus(TaskStatusEnum.Finished)

                Return BooleanResult.TrueResult
            Else
                TaskResult = New ObjectResult(Of UnScheduleResult)(result)
                SetStatus(TaskStatusEnum.Faulted)
                Return New BooleanResult(False, result.FailureReason)
            End If

        Catch ex As Exception
            ' The exception is wrapped in the same result type, so readers of TaskResult see one
            ' type.
            TaskResult = New ObjectResult(Of UnScheduleResult)(ex)
            SetStatusWithException(TaskStatusEnum.Faulted, ex)
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region


End Class
End Namespace
