' Runs a two-step background task that removes adverts from one station's shared playout log over
' a range of hours. The prepare step checks the parameters, widens the range to whole UTC hours,
' sets the subtitle and fetches the shared log. The work step then passes the stored parameters
' and the first progress action to that log's removal call. The log is kept in a field between the
' two steps, so the work step refuses to run unless preparation got that far. Each outcome is
' stored in TaskResult and reflected in the task status.
Imports System.Diagnostics.CodeAnalysis
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Scheduling

Namespace MyriadTasks
Public Class RemoveAdvertsFromLogMyriadTask
    Inherits MyriadTaskBase

#Region "Params Class"
    <SuppressMessage("ReSharper", "MemberHidesStaticFromOuterClass")>
    Public Class UnScheduleTaskParams
        Inherits MyriadTaskParamsBase

        Public StationId As Integer
        Public RemoveParams As MyriadLog.RemoveAdvertsParams
    End Class
#End Region

    Private _Params As UnScheduleTaskParams
    Public Overrides Property Params As MyriadTaskParamsBase
        Get
            Return _Params
        End Get
        Set(value As MyriadTaskParamsBase)
            ' Change notification is raised only when the value differs by Equals; a params object
            ' of another type makes DirectCast throw InvalidCastException.
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = DirectCast(value, UnScheduleTaskParams)
                NotifyPropertyChanged(NameOf(Params))
            End If
        End Set
    End Property

#Region "New"
    Public Sub New()
        Title = "Removing Adverts"
        CanBeCancelled = False
    End Sub

    Public Sub New(creator As MyriadUser, database As MyriadDatabase)
        MyBase.New(creator, database)
        Title = "Removing Adverts"
        CanBeCancelled = False
    End Sub
#End Region

#Region "DoPrepareWork"
    Private _SharedLog As MyriadLog
    Private _PrepareTaskIsSynchronous As Boolean = True
    Public Overrides ReadOnly Property PrepareTaskIsSynchronous As Boolean
        Get
            Return _PrepareTaskIsSynchronous
        End Get
    End Property

    Protected Overrides Sub PopulateMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        ' Any error while computing the metric is swallowed, so metrics never fail the task.
        If _Params?.RemoveParams IsNot Nothing Then
            Try
                ' After preparation the span 09:00:00 to 11:59:59 is about 2.9997 hours, which
                ' rounds to 3.
                metrics("numberHours") =
                    Math.Round((_Params.RemoveParams.LastHourUtc - _Params.RemoveParams.FirstHourUtc).TotalHours, 0)
            Catch ex As Exception

            End Try

        End If


    End Sub

    Protected Overrides Async Function DoPrepareWorkAsync(params As MyriadTaskParamsBase) As Task(Of BooleanResult)
        Try
            Me._Params = EnsureParamsValid(Of UnScheduleTaskParams)(params)

            If _Params.RemoveParams Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Remove Params object"}

            If Me.MyriadDatabase Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Myriad database object"}

            'Get dates as UTC
            With _Params.RemoveParams
                .CurrentUser = MyriadUser
                ' The first hour is cut to minute 0 and the last hour is stretched to 59:59, so
                ' both end hours are fully included. The kind is set to Utc without any
                ' conversion, so the incoming values are treated as already being UTC.
                .FirstHourUtc = New DateTime(.FirstHourUtc.Year, .FirstHourUtc.Month, .FirstHourUtc.Day,
                                             .FirstHourUtc.Hour, 0, 0, DateTimeKind.Utc)
                .LastHourUtc = New DateTime(.LastHourUtc.Year, .LastHourUtc.Month, .LastHourUtc.Day, .LastHourUtc.Hour,
                                            59,
                                            59, DateTimeKind.Utc)
                Title = "Removing Adverts"
                ' The subtitle converts the UTC range back to local time for display.
                SubTitle = $"{ToShortDateTimeString(.FirstHourUtc.ToLocalTime)} to {ToShortDateTimeString(.LastHourUtc.ToLocalTime)}"
            End With


            _SharedLog = Me.MyriadDatabase.GetSharedPlayoutLog(_Params.StationId, True)

            ' This failure is stored in TaskResult as well as returned, unlike the earlier checks.
            If _SharedLog Is Nothing Then
                Me.TaskResult = New BooleanResult(False) With {.FailMessage = "Station could not be found in the database"}
                Return DirectCast(Me.TaskResult, BooleanResult)
            End If

            Me.SetStatus(TaskStatusEnum.Prepared)
            ' This keeps the method Async with nothing real to await, so it finishes
            ' synchronously, matching PrepareTaskIsSynchronous.
            Await Task.CompletedTask
            Return BooleanResult.TrueResult
        Catch ex As Exception
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region

#Region "DoTaskWork"
    Protected Overrides Async Function DoTaskWorkAsync() As Task(Of BooleanResult)
        Try

            If Me.MyriadDatabase Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Myriad database object"}

            ' _SharedLog is set only by a successful DoPrepareWorkAsync, so it marks whether
            ' preparation happened.
            If Me._SharedLog Is Nothing Then Return New BooleanResult(False, "RemoveAdverts is not prepared")

            Me.SetStatus(TaskStatusEnum.Running)
            ' Progress must be a ProgressClass or the cast throws. If it has no actions, Nothing
            ' is passed as the progress action.
            Dim result As MyriadLog.RemoveAdvertsResult = Await _SharedLog.RemoveAdvertsAsync(Me._Params.RemoveParams,
                                                                                             DirectCast(Me.Progress, ProgressClass).Actions.FirstOrDefault(),
                                                                                             True)
            ' Both branches store the full removal result so callers can read its details. Only
            ' the status and the returned Boolean differ.
            If result.Success Then
                Me.TaskResult = New ObjectResult(Of MyriadLog.RemoveAdvertsResult)(result)
                Me.SetStatus(TaskStatusEnum.Finished)
                Return BooleanResult.TrueResult
            Else
                Me.TaskResult = New ObjectResult(Of MyriadLog.RemoveAdvertsResult)(result)
                Me.SetStatus(TaskStatusEnum.Faulted)
                Return New BooleanResult(False)
            End If

        Catch ex As Exception
            ' The exception is wrapped in the same ObjectResult type, so consumers see one result
            ' type on every path.
            Me.TaskResult = New ObjectResult(Of MyriadLog.RemoveAdvertsResult)(ex)
            Me.SetStatusWithException(TaskStatusEnum.Faulted, ex)
            Return New BooleanResult(ex)
        End Try


    End Function
#End Region

End Class
End Namespace
