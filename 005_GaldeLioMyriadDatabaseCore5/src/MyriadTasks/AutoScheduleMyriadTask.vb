' Runs automatic scheduling for one station over an hour range as a task. DoPrepareWorkAsync
' checks the params, widens the range to whole UTC hours, sets the subtitle and builds the
' AutoSchedule object. DoTaskWorkAsync then runs that object and stores its result. Both steps
' share _Params and _AutoSchedule, so prepare must run first; if it has not, the work step returns
' a "not prepared" failure. Status moves Prepared, then Running, then Finished or Faulted.
Imports GaldeLio.MyriadCore5.Connections.Responses

Namespace MyriadTasks
''' <summary>
''' Task to manage the execution of scheduling using AutoSchedule
''' </summary>
Public Class AutoScheduleMyriadTask
    Inherits MyriadTaskBase

#Region "Inner class : AutoScheduleTaskParams" 'this class contains the params for this task ------------------------------------

    ''' <summary>
    ''' Params class : creates the AutoScheduleTaskParams object  - which identifies the station and the AutoSchedule.AutoScheduleParams object
    ''' </summary>
    Public Class AutoScheduleTaskParams
        Inherits MyriadTaskParamsBase

        ''' <summary>
        ''' Passed to the AutoSchedule constructor during prepare to pick the station.
        ''' </summary>
        Public StationId As Integer
        ''' <summary>
        ''' Changed in place during prepare: silent mode, progress sink and hour-aligned bounds are
        ''' written back into this object.
        ''' </summary>
        Public ASParams As AutoSchedule.AutoScheduleParams

        Public Sub New() : End Sub
    End Class
#End Region

#Region "Class level declarations" '--------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Set by both the Params setter and DoPrepareWorkAsync; the work step reads ASParams from it.
    ''' </summary>
    Private _Params As AutoScheduleTaskParams
    ''' <summary>
    ''' Stays Nothing until prepare succeeds, which is how DoTaskWorkAsync detects an unprepared
    ''' task.
    ''' </summary>
    Private _AutoSchedule As AutoSchedule

#End Region

#Region "Constructors" '-------------------------------------------------------------------------------------------------


    Public Sub New()
        Title = "Scheduling"
        CanBeCancelled = False
    End Sub


    Public Sub New(creator As MyriadUser, database As MyriadDatabase)
        MyBase.New(creator, database)
        Title = "Scheduling"
        CanBeCancelled = False
    End Sub

#End Region

#Region "Props" '---------------------------------------------------------------------------------------------------------------

    Public Overrides Property Params As MyriadTaskParamsBase
        Get
            Return _Params
        End Get
        Set(value As MyriadTaskParamsBase)
            ' The CType below throws InvalidCastException if value is a params object of another
            ' task type.
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = CType(value, AutoScheduleTaskParams)
                NotifyPropertyChanged("Params")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class assigns it, so prepare is always reported as synchronous.
    ''' </summary>
    Private _PrepareTaskIsSynchronous As Boolean = True
    Public Overrides ReadOnly Property PrepareTaskIsSynchronous As Boolean
        Get
            Return _PrepareTaskIsSynchronous
        End Get
    End Property

    Protected Overrides Sub PopulateMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        If _Params IsNot Nothing AndAlso _Params.ASParams IsNot Nothing Then
            Try
                ' After prepare, a range of 08:00:00 to 10:59:59 gives 2.9997 hours, which rounds
                ' to 3. Any error is swallowed so that metrics cannot fail the task.
                metrics("numberHours") = Math.Round((_Params.ASParams.LastHourUtc - _Params.ASParams.FirstHourUtc).TotalHours, 0)
            Catch ex As Exception
                'Swallow...
            End Try
        End If
    End Sub
#End Region

#Region "Prepare Work for the task - sets up params/object/opening data source connection" '------------------------------------

    Protected Overrides Async Function DoPrepareWorkAsync(params As MyriadTaskParamsBase) As Task(Of BooleanResult)
        Try
            ' A throw from here is caught below and returned as a failed result.
            _Params = EnsureParamsValid(Of AutoScheduleTaskParams)(params)

            If _Params.ASParams Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No AutoSchedule Params object"}
            If MyriadDatabase Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Myriad database object"}

            With _Params.ASParams
                .SilentMode = True
                ' Routes scheduler progress to this task's own progress reporting.
                .Progress = Progress
                ' Truncates to the start of the hour, so 08:47 becomes 08:00:00. The date parts
                ' are reused without conversion, so the input is taken to be UTC already.
                .FirstHourUtc = New DateTime(.FirstHourUtc.Year, .FirstHourUtc.Month, .FirstHourUtc.Day, .FirstHourUtc.Hour, 0, 0, DateTimeKind.Utc)
                ' Extends to the end of the hour, so 10:12 becomes 10:59:59 and the last hour is
                ' fully included.
                .LastHourUtc = New DateTime(.LastHourUtc.Year, .LastHourUtc.Month, .LastHourUtc.Day, .LastHourUtc.Hour, 59, 59, DateTimeKind.Utc)

                Title = "Scheduling"
                ' Bounds are converted to local time only for display.
                SubTitle = $"{ModGeneral.ToShortDateTimeString(.FirstHourUtc.ToLocalTime)} to {ModGeneral.ToShortDateTimeString(.LastHourUtc.ToLocalTime)}"
            End With

            _AutoSchedule = New AutoSchedule(MyriadDatabase, _Params.StationId)

            SetStatus(TaskStatusEnum.Prepared)

            ' Keeps the method Async although nothing is awaited, so it completes synchronously,
            ' as PrepareTaskIsSynchronous reports.
            Await Task.CompletedTask

            Return BooleanResult.TrueResult

        Catch ex As Exception
            ' A prepare failure returns a result but does not set a Faulted status, unlike the
            ' work step.
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region

#Region "Task work method" '----------------------------------------------------------------------------------------------------

    Protected Overrides Async Function DoTaskWorkAsync() As Task(Of BooleanResult)
        Try
            If MyriadDatabase Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Myriad database object"}
            ' Reached when prepare was never run or failed before the scheduler was built.
            If _AutoSchedule Is Nothing Then Return New BooleanResult(False, "AutoSchedule is not prepared")

            SetStatus(TaskStatusEnum.Running)

            Dim result = Await _AutoSchedule.AutoScheduleAsync(_Params.ASParams)

            ' Both branches store the full result in TaskResult, so callers can inspect it even
            ' when scheduling reports failure.
            If result.SchedulingResult Then
                TaskResult = New ObjectResult(Of AutoSchedule.AutoScheduleResult)(result)
                SetStatus(TaskStatusEnum.Finished)

                Return BooleanResult.TrueResult
            Else
                TaskResult = New ObjectResult(Of AutoSchedule.AutoScheduleResult)(result)
                SetStatus(TaskStatusEnum.Faulted)
                Return New BooleanResult(False, result.FailureReason)
            End If

        Catch ex As Exception
            ' An exception is wrapped in the same result type, so TaskResult always has a
            ' consistent type for readers.
            TaskResult = New ObjectResult(Of AutoSchedule.AutoScheduleResult)(ex)
            SetStatusWithException(TaskStatusEnum.Faulted, ex)
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region


End Class
End Namespace
