' Runs a cancellable sample task that simulates work in two timed phases. Preparation validates
' and stores the params, then steps progress from 1 to 100. The work phase can first wait until a
' given UTC time, then steps progress again. Each phase resets a shared event when it starts and
' sets it in Finally, so cancellation handling waits for the running phase to unwind before the
' status becomes Cancelled.
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses

Namespace MyriadTasks
Public Class ExampleMyriadTask
    Inherits MyriadTaskBase

#Region "Helper Classes"
    Public Class ExampleTasksParams
        Inherits MyriadTaskParamsBase
        Property DelayUntilUtc As Date?
    End Class

#End Region

    Private _myParams As ExampleTasksParams
    ''' <summary>
    ''' Starts signalled so that a cancellation arriving before any phase runs does not block.
    ''' </summary>
    Protected _Event As New ManualResetEventSlim(True)

    Private _PrepareTaskIsSynchronous As Boolean = False   'Set to TRUE on this if the PrepareTask Result will return immediately without awaiting (greatly improves UI responsiveness)
    Public Overrides ReadOnly Property PrepareTaskIsSynchronous As Boolean
        Get
            Return _PrepareTaskIsSynchronous
        End Get
    End Property

    'You MUST override the Params Property so it is strong typed with your TYPE of ExampleTasksParams in each subclassed Task
    Public Overrides Property Params As MyriadTaskParamsBase
        Get
            Return _myParams
        End Get
        Set(value As MyriadTaskParamsBase)
            ' The change notification is raised only when the value differs. CType throws if the
            ' value is some other params type.
            If _myParams Is Nothing OrElse Not _myParams.Equals(value) Then
                _myParams = CType(value, ExampleTasksParams)
                NotifyPropertyChanged("Params")
            End If
        End Set
    End Property

    Protected Overrides Sub PopulateMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        Exit Sub
    End Sub

    ''' <summary>
    ''' Completed and cancelled tasks remove themselves, while failed ones stay listed.
    ''' </summary>
    Public Sub New()
        CanBeCancelled = True
        AutoRemoveOnFailed = False
        AutoRemoveOnCompletion = True
        AutoRemoveOnCancelled = True

        Title = "Example task"
        SubTitle = "Exampling"
    End Sub

    Private Function GetValidParams(Of T As MyriadTaskParamsBase)(params As MyriadTaskParamsBase) As T
        Return EnsureParamsValid(Of T)(params)
    End Function

    Protected Overrides Async Function DoPrepareWorkAsync(params As MyriadTaskParamsBase) As Task(Of BooleanResult)
        Await Task.CompletedTask
        Try

            SetStatus(TaskStatusEnum.Preparing)
            _Event.Reset()
            _myParams = GetValidParams(Of ExampleTasksParams)(params)

            ' 100 steps of 37 ms take about 3.7 seconds. Each delay observes the token, so a
            ' cancellation surfaces here as TaskCanceledException.
            For i = 1 To 100
                SetProgress(i)
                Await Task.Delay(TimeSpan.FromMilliseconds(37), CancellationToken)   'Give a chance to be cancelled
            Next

            ThrowIfCancelled()

            SetStatus(TaskStatusEnum.Prepared)
            Return New BooleanResult(True)
        Catch tce As TaskCanceledException
            Return New BooleanResult(False)
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            SetStatusWithException(TaskStatusEnum.Faulted, ex)
            Return New BooleanResult(False)
        Finally
            ' Setting the event in Finally releases the Wait in DoCancellationWorkAsync on every
            ' exit path.
            _Event.Set()
        End Try
    End Function

    Protected Overrides Async Function DoTaskWorkAsync() As Task(Of BooleanResult)
        'At this point, the DoPrepareWork() code has run to completion perfectly
        'So everything with params should just work because it was validated by the preparation function

        SetStatus(TaskStatusEnum.Running)
        SetProgress(0)

        Try
            _Event.Reset()

            ' A DelayUntilUtc 10 s ahead gives a 10 s wait. A missing or past time gives zero or a
            ' negative span, so no wait happens.
            Dim delayUntil As TimeSpan = If(_myParams.DelayUntilUtc.HasValue, _myParams.DelayUntilUtc.Value - DateTime.UtcNow, TimeSpan.Zero)
            If delayUntil > TimeSpan.Zero Then
                Await Task.Delay(delayUntil, CancellationToken)   'Give a chance to be cancelled

            End If

            For i = 1 To 100

                SetProgress(i)
                Await Task.Delay(TimeSpan.FromMilliseconds(25), CancellationToken)   'Give a chance to be cancelled
            Next
            ThrowIfCancelled()

            ' TaskResult mirrors the returned value, so readers of the property see the same
            ' outcome.
            TaskResult = New BooleanResult(True)
            SetStatus(TaskStatusEnum.Finished)
            Return New BooleanResult(True)
        Catch tce As TaskCanceledException
            TaskResult = New BooleanResult(False)
            Return CType(TaskResult, BooleanResult)
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            ' Only the faulted path keeps the exception in TaskResult.
            TaskResult = New BooleanResult(False, ex)
            SetStatusWithException(TaskStatusEnum.Faulted, ex)
            Return New BooleanResult(False)
        Finally
            _Event.Set()
        End Try
    End Function

    Protected Overrides Async Function DoCancellationWorkAsync() As Task(Of Boolean)
        ' Blocks the calling thread until the running phase's Finally sets the event.
        _Event.Wait()
        Await Task.CompletedTask
        SetStatus(TaskStatusEnum.Cancelled)
        Return True
    End Function
End Class
End Namespace
