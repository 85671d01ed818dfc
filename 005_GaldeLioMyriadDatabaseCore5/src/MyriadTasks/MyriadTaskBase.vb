Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace MyriadTasks

''' <summary>
''' base class for all Myriad tasks
''' the purpose of these tasks is to encapsulate individual tasks that the Myriad UI can execute.
''' This maybe in the form of a user initiated task or internal server initiated task.
'''
''' <para>
''' The client will have a list of tasks that it is managing.
''' On the server (MyriadDatabaseSvr), it will have a global task list.
''' 
''' In the case of the client tasks the task manager is maintained locally whereas on the server side,the MyriadTaskManager instance
''' when initiated registers as the global task manager.
''' The MyriadTaskManager on the server only has a static list (Shared member) and acts as the task runner.
''' The client maintains a non-static collection (here.)
''' </para>
''' 
''' <para>
''' When setting task information (like progress, status, results) etc the actual client you are running on will
''' forward any local requests to the remote server.
''' </para>
''' 
''' <para>
''' If you want any code to run on the server's side, then make sure the code is running on the server's side.
''' To help guide you in the right direction, functions like Prepare and DoTaskWorkAsync will be running on the server's side,
''' whereas the status update and progress functions will forwad to the various clients.
'''
''' </para>
'''
''' </summary>
''' <remarks></remarks>
<KnownType(GetType(ExampleMyriadTask))>
<KnownType(GetType(AutoScheduleMyriadTask))>
<KnownType(GetType(UnScheduleMyriadTask))>
<KnownType(GetType(ScheduleAdvertsMyriadTask))>
<KnownType(GetType(RemoveAdvertsFromLogMyriadTask))>
Public MustInherit Class MyriadTaskBase
    Implements INotifyPropertyChanged, IDisposable

#Region "Status enum"
    ''' <summary>
    ''' Finished, Cancelled and Faulted are the terminal states. Reaching one records the completion
    ''' time, full progress and the TaskEnded metrics.
    ''' </summary>
    Public Enum TaskStatusEnum
        Created = 0
        Preparing = 1
        Prepared = 2
        Starting = 3
        Running = 4
        Finished = 5
        Cancelling = 6
        Cancelled = 7
        Faulted = 8

    End Enum

#End Region

#Region "Triggers for the UI or Server to monitor (Take Care - two way event trigger to client)"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

    End Sub

#End Region

#Region "Statistics and tracking"
    Private _Metrics As New ObjectWatcher(Me)

#End Region

    Public MustOverride Property Params As MyriadTaskParamsBase

    ''' <summary>
    ''' Set this to true if the prepare time is going to be quick for your task
    ''' </summary>
    Public MustOverride ReadOnly Property PrepareTaskIsSynchronous As Boolean

#Region "Task Implementation"

    'only UI will have these.
    <JsonIgnore()>
    <IgnoreDataMember> Public Dispatcher As Dispatcher

    Private _CreatedDateTimeUtc As DateTime = Date.UtcNow

    Public ReadOnly Property CreatedDateTimeUtc As DateTime
        Get
            Return _CreatedDateTimeUtc
        End Get
    End Property

    Private _StartedDateTimeUtc As DateTime?

    Public Property StartedDateTimeUtc As DateTime?
        Get
            Return _StartedDateTimeUtc
        End Get
        Set(value As DateTime?)
            ' While unset, every assignment raises PropertyChanged, even assigning Nothing. Once
            ' set, only a different value does.
            If Not _StartedDateTimeUtc.HasValue OrElse Not _StartedDateTimeUtc.Equals(value) Then
                _StartedDateTimeUtc = value
                NotifyPropertyChanged(NameOf(StartedDateTimeUtc))
            End If
        End Set
    End Property

    Private _CompletedDateTimeUtc As DateTime?

    Public Property CompletedDateTimeUtc As DateTime?
        Get
            Return _CompletedDateTimeUtc
        End Get
        Set(value As DateTime?)
            If Not _CompletedDateTimeUtc.HasValue OrElse Not _CompletedDateTimeUtc.Equals(value) Then
                _CompletedDateTimeUtc = value
                NotifyPropertyChanged(NameOf(CompletedDateTimeUtc))
            End If
        End Set
    End Property



    Private _TaskGuid As Guid = Guid.NewGuid()

    Public ReadOnly Property TaskGuid As Guid
        Get
            Return _TaskGuid
        End Get
    End Property

    Private _CreatorContactReference As Integer

    Public Property CreatorContactReference As Integer
        Get
            Return _CreatorContactReference
        End Get
        Set(value As Integer)
            If Not (_CreatorContactReference.Equals(value)) Then

                _CreatorContactReference = value
                NotifyPropertyChanged(NameOf(CreatorContactReference))
            End If
        End Set
    End Property

    Private _CreatorConnectionId As String

    Public Property CreatorConnectionId As String
        Get
            Return _CreatorConnectionId
        End Get
        Set(value As String)
            ' Ordinal, case-sensitive compare. While the field is Nothing, any assignment raises
            ' PropertyChanged.
            If _CreatorConnectionId Is Nothing OrElse Not (_CreatorConnectionId.Equals(value)) Then

                _CreatorConnectionId = value
                NotifyPropertyChanged(NameOf(CreatorConnectionId))
            End If
        End Set
    End Property

    Private _CreatorLoginName As String

    Public Property CreatorLoginName As String
        Get
            Return _CreatorLoginName
        End Get
        Set(value As String)
            If _CreatorLoginName Is Nothing OrElse Not (_CreatorLoginName.Equals(value)) Then

                _CreatorLoginName = value
                NotifyPropertyChanged(NameOf(CreatorLoginName))
            End If
        End Set
    End Property

    <JsonIgnore()>
    <IgnoreDataMember>
    Protected ReadOnly MyriadDatabase As MyriadDatabase
    <JsonIgnore()>
    <IgnoreDataMember>
    Protected ReadOnly MyriadUser As MyriadUser

    'parameterless constructor, used for deserialization.
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Will create a task that will use the MyriadUser.MyriadDatabase Level 1 access
    ''' </summary>
    ''' <param name="creator"></param>
    Protected Sub New(creator As MyriadUser, database As MyriadDatabase)
        Me.MyriadDatabase = database
        Me.MyriadUser = creator

        ' With no creator, the contact reference stays 0 and the login name stays Nothing.
        If creator IsNot Nothing Then
            CreatorContactReference = creator.Reference
            CreatorLoginName = creator.LoginName
        End If
    End Sub

    ReadOnly Property Summary As String
        Get
            ' String.Format renders a Nothing login name as empty, giving " - SubTitle".
            Dim _Sum = String.Format("{0} - {1}", CreatorLoginName, SubTitle)
            ' Cancelling is always shown. A final state is shown only when the matching AutoRemove
            ' flag is False, since an auto-removed task is not left on view.
            If Me.Status = TaskStatusEnum.Cancelling Then
                _Sum += " (Cancelling)"
            ElseIf Not AutoRemoveOnCancelled AndAlso Status = TaskStatusEnum.Cancelled Then
                _Sum += " (Cancelled)"
            ElseIf Not AutoRemoveOnCompletion AndAlso Status = TaskStatusEnum.Finished Then
                _Sum += " (Completed)"
            ElseIf Not AutoRemoveOnFailed AndAlso Status = TaskStatusEnum.Faulted Then
                _Sum += " (Failed)"
            End If
            Return _Sum
        End Get
    End Property

    Private _Title As String
    Public Property Title As String
        Get
            Return _Title
        End Get
        Protected Set(value As String)
            If _Title Is Nothing OrElse Not _Title.Equals(value) Then
                _Title = value
                If _Progress IsNot Nothing Then
                    ' Keeps the progress caption in step with the title.
                    _Progress.MultiLineCaption = value
                End If

                NotifyPropertyChanged(NameOf(Title))
            End If
        End Set
    End Property

    Private _SubTitle As String
    Public Property SubTitle As String
        Get
            Return _SubTitle
        End Get
        Protected Set(value As String)
            If _SubTitle Is Nothing OrElse Not _SubTitle.Equals(value) Then
                _SubTitle = value
                NotifyPropertyChanged(NameOf(SubTitle))
            End If
        End Set
    End Property

    ''' <summary>
    ''' returns null if not started, returns time between start and now if running, between start and end if completed.
    ''' </summary>
    Public ReadOnly Property RunDuration As TimeSpan?
        Get
            ' Only Running and Finished give a duration. Cancelled and Faulted return Nothing even
            ' though both times may be set. If the start time is Nothing, the lifted subtraction
            ' gives Nothing. For example, a start at 10:00:00 and an end at 10:00:45 gives 45
            ' seconds.
            Select Case Me.Status
                Case TaskStatusEnum.Running
                    Dim et As DateTime = Date.UtcNow
                    Dim st As DateTime? = Me.StartedDateTimeUtc
                    Return et - st
                Case TaskStatusEnum.Finished
                    ' SetStatusWithException sets the completion time before Status becomes
                    ' Finished, so Value is present on that path.
                    Dim et As DateTime = Me.CompletedDateTimeUtc.Value
                    Dim st As DateTime? = Me.StartedDateTimeUtc
                    Return et - st
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

#Region "UI configuration"

    ''' <summary>
    ''' basically we know if we have this property on a JSON object, all four booleans will exist. 
    ''' and the results will direct the UI how to respond to various events.
    ''' 
    ''' If we are missing these fields then we treat the defaults as TRUE, however for the serialized cases (server)
    ''' they will have all four states set to something relevant as they are serialized.
    ''' </summary>
    ''' <returns></returns>
    Property CanBeCancelled As Boolean = True

    ''' <summary>
    ''' defaults to true. This gives a clue to the UI with regards to configuring the task UI
    ''' </summary>
    ''' <returns></returns>
    Overridable Property AutoRemoveOnCancelled As Boolean = True

    ''' <summary>
    ''' defaults to true. This gives a clue to the UI with regards to configuring the task UI
    ''' </summary>
    ''' <returns></returns>
    Overridable Property AutoRemoveOnCompletion As Boolean = True

    ''' <summary>
    ''' defaults to true. This gives a clue to the UI with regards to configuring the task UI
    ''' </summary>
    ''' <returns></returns>
    Overridable Property AutoRemoveOnFailed As Boolean = True

    Private ReadOnly _CancellationTokenSource As New CancellationTokenSource
    ''' <summary>
    ''' Captured once from the source, which is cancelled only by SetStatusWithException on entering
    ''' Cancelling.
    ''' </summary>
    Protected ReadOnly CancellationToken As CancellationToken = _CancellationTokenSource.Token

    Protected TaskManager As IMyriadTaskManager

    ''' <summary>
    ''' For use inside DoTaskWorkAsync between steps. It throws TaskCanceledException once
    ''' Cancelling has been entered.
    ''' </summary>
    Protected Sub ThrowIfCancelled()
        If _CancellationTokenSource.IsCancellationRequested Then
            Throw New TaskCanceledException
        End If
    End Sub

    ''' <summary>
    ''' Call to initiate the long runner task.
    ''' </summary>
    Public Function StartTask() As BooleanResult
        ' The early return below exits the debug trace itself because it lies outside the Try
        ' whose Finally does so.
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' Only a Prepared task may start. Every other status maps to a failure message below.
        If Me.Status <> TaskStatusEnum.Prepared Then
            Dim NO As BooleanResult = Nothing

            Select Case Me.Status
                Case TaskStatusEnum.Created
                    NO = New BooleanResult(False, "Task not prepared.")
                Case TaskStatusEnum.Preparing
                    NO = New BooleanResult(False, "Task not yet prepared.")
                Case TaskStatusEnum.Running
                    NO = New BooleanResult(False, "Task is running.")
                Case TaskStatusEnum.Starting
                    NO = New BooleanResult(False, "Task is starting.")
                Case TaskStatusEnum.Cancelling
                    NO = New BooleanResult(False, "Task is cancelling.")
                Case TaskStatusEnum.Cancelled
                    NO = New BooleanResult(False, "Task is cancelled.")
                Case TaskStatusEnum.Faulted
                    NO = New BooleanResult(False, "Task is faulted.")
                Case TaskStatusEnum.Finished
                    NO = New BooleanResult(False, "Task is finished.")

            End Select

            If NO IsNot Nothing Then
                'cant start a task which has a current status
                ___BRDebug.ExitMethod2(DebugMode.Normal, NO.FailMessage)
                Return NO
            End If
        End If

        Try
            'start the task
            SetStatus(TaskStatusEnum.Starting)
            ' The token stops the work being scheduled if cancellation was already requested.
            ' StartTask does not wait for the work. Exceptions from DoTaskWorkAsync end up in the
            ' stored task, not in the Catch blocks below; a continuation then sets Faulted. Moving
            ' the status to Running and Finished is up to the work itself.
            _TaskWorkload = Task.Run(Function() DoTaskWorkAsync(), CancellationToken)
            _TaskWorkload.ContinueWith(Sub(t) SetStatusWithException(TaskStatusEnum.Faulted, t.Exception.GetBaseException()), TaskContinuationOptions.OnlyOnFaulted)
            Return New BooleanResult(True)
        Catch e As TaskCanceledException
            SetStatus(TaskStatusEnum.Cancelled)
            Return New BooleanResult(False, "Cancelled")
        Catch e As Exception
            'we have had a problem running the task itself. This shouldnt really happen.
            SetStatusWithException(TaskStatusEnum.Faulted, e)
            Dim ErrMessage = ___BRDebug.ReportError(Nothing, $"starting the task ('{Summary}') running", e, True, False)
            Return New BooleanResult(False, e) With {.FailMessage = ErrMessage}
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>
    ''' TryCast gives Nothing both for a Nothing argument and for a wrong type, so either case
    ''' throws ArgumentException.
    ''' </summary>
    Protected Overridable Function EnsureParamsValid(Of T As MyriadTaskParamsBase)(params As MyriadTaskParamsBase) As T

        Dim theParams = TryCast(params, T)

        If theParams Is Nothing Then
            Throw New ArgumentException($"Invalid parameters type, they should be of type {GetType(T)}")
        End If

        Return theParams
    End Function

    ''' <summary>
    ''' if true, then the task is either cancelling or cancelled or has cancel requested
    ''' </summary>
    ''' <returns></returns>
    Property IsCancelling As Boolean
        Get
            Return _IsCancelling
        End Get
        Protected Set(value As Boolean)
            If Not _IsCancelling.Equals(value) Then
                _IsCancelling = value
                NotifyPropertyChanged(NameOf(IsCancelling))
            End If

        End Set
    End Property

    Private _IsCancelling As Boolean

    ''' <summary>
    ''' if true then the task is cancelled.
    ''' </summary>
    ''' <returns></returns>
    Property IsCancelled As Boolean
        Get
            Return _IsCancelled
        End Get
        Protected Set(value As Boolean)
            If Not _IsCancelled.Equals(value) Then
                _IsCancelled = value
                NotifyPropertyChanged(NameOf(IsCancelled))
            End If

        End Set
    End Property

    Private _IsCancelled As Boolean

    Private _Status As TaskStatusEnum

    ''' <summary>
    ''' This status is by definition on the server For this object. This value should not be reset by anyone. Only explicit
    ''' Because the nature of status requires some kind of right. 
    ''' Only read by others. 
    ''' </summary>
    ''' <returns></returns>
    Public Property Status As TaskStatusEnum
        Get
            Return _Status
        End Get
        Set(value As TaskStatusEnum)
            ' Summary is derived from Status, so both changes are raised.
            If Not _Status.Equals(value) Then
                _Status = value
                NotifyPropertyChanged(NameOf(Status))
                NotifyPropertyChanged(NameOf(Summary))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Task Result should be updated by the Task's own logic.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _TaskResult As ResultBase

    Public Property TaskResult As ResultBase
        Get
            Return _TaskResult
        End Get
        Set(value As ResultBase)
            If _TaskResult Is Nothing OrElse Not _TaskResult.Equals(value) Then
                _TaskResult = value
                NotifyPropertyChanged(NameOf(TaskResult))
            End If
        End Set
    End Property

    ''' 
    ''' <summary>
    ''' May throw an InvalidOperationEx if the status does not confirm
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Protected Sub SetStatus(value As TaskStatusEnum)
        SetStatusWithException(value, Nothing)
    End Sub

    Protected Sub SetStatusWithException(value As TaskStatusEnum, ex As Exception)
        ' Setting the current status again does nothing: no timestamps, metrics, token cancel,
        ' callback or manager notice.
        If Not Status.Equals(value) Then

            Select Case value
                Case TaskStatusEnum.Running
                    StartedDateTimeUtc = Date.UtcNow
                Case TaskStatusEnum.Finished, TaskStatusEnum.Cancelled, TaskStatusEnum.Faulted

                    CompletedDateTimeUtc = Date.UtcNow
                    ' Every terminal status shows full progress, including Cancelled and Faulted.
                    Me.SetProgress(100)

                    Dim props As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    props("TaskType") = Me.GetType().Name
                    props("FinalStatus") = value.ToString

                    Dim metrics As Dictionary(Of String, Double) = New Dictionary(Of String, Double)

                    If StartedDateTimeUtc.HasValue Then
                        ' Elapsed time from the Running stamp, in milliseconds. For example, a
                        ' start at 12:00:00.000 and an end at 12:00:02.500 gives 2500. It is left
                        ' out when the task never reached Running, such as a cancel while
                        ' Prepared.
                        metrics("timeTakenDuration") = (DateTime.UtcNow - StartedDateTimeUtc.Value).TotalMilliseconds
                    End If

                    ' PopulateMetrics runs before Status is assigned below, so an override still
                    ' sees the previous status; the final status is passed in props("FinalStatus")
                    ' instead.
                    Me.PopulateMetrics(props, metrics)
                    Me._Metrics.TrackEvent("TaskEnded", props, metrics)
            End Select

            ' Status is assigned after the metrics are recorded but before the cancellation flags
            ' and notifications, so the callback and manager see the new value.
            Status = value

            If value = TaskStatusEnum.Cancelling Then
                ' The token is cancelled only on entering Cancelling. The default
                ' DoCancellationWorkAsync goes Cancelling then Cancelled, so the token is already
                ' cancelled when Cancelled is reached that way.
                _CancellationTokenSource.Cancel()
            End If
            ' Each flag is true in exactly one status. After Cancelled, IsCancelling goes back to
            ' False.
            IsCancelling = (Status = TaskStatusEnum.Cancelling)
            IsCancelled = (Status = TaskStatusEnum.Cancelled)

            ' The callback is told before the task manager. Either may be Nothing, in which case
            ' that notice is skipped.
            Me._Callback?.HandleStatusChange(Me, value)
            If ex Is Nothing Then
                TaskManager?.TaskStatusChanged(Me, New MyriadTaskStatusEventArgs(value))
            Else
                TaskManager?.TaskStatusChanged(Me, New MyriadTaskStatusEventArgs(value) With {.Exception = ex})
            End If

        End If
    End Sub

#End Region

#Region "Progress Information"

    'On the Server Side this is largely meaningless
    ''' <summary>
    ''' the actual task itself is now responsible for reporting its own percent complete.
    ''' The UI will respond to this
    ''' The server will trigger a NotifyProgressChanged() to its history collection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Sub SetProgress(progress As Single)
        ' When a dispatcher is assigned, the update is queued on it and runs after this method
        ' returns; otherwise it runs at once. CInt rounds
        ' half to even, so 42.5 reports 42 and 43.5 reports 44.
        Dim update As Action = Sub()
                                   If Me.Progress IsNot Nothing Then
                                       'will fire two events but DP only triggers when dirty.
                                       Me.Progress.CurrentActionProgress = progress

                                   End If

                                   TaskManager?.TaskProgressChanged(Me, New ProgressChangedEventArgs(CInt(progress), Nothing))
                               End Sub
        If Dispatcher IsNot Nothing Then
            Dispatcher.InvokeAsync(update)
        Else
            update()
        End If
    End Sub

    ''' <summary>
    ''' WithEvents rewires the handlers below when Progress is assigned a new tracker.
    ''' </summary>
    Private WithEvents _Progress As New ProgressClassTracker

    Public Property Progress As ProgressClassTracker
        Get
            Return _Progress
        End Get
        Set(value As ProgressClassTracker)

            If _Progress Is Nothing OrElse Not _Progress.Equals(value) Then
                _Progress = value
                NotifyPropertyChanged(NameOf(Progress))
            End If
        End Set
    End Property

    ''' <summary>
    ''' These handlers forward to the callback and do nothing when no callback is set.
    ''' </summary>
    Private Sub _Progress_CurrentActionCaptionChangedEvent(sender As GaldeLio.Common5.ProgressClass, e As String) Handles _Progress.CurrentActionCaptionChangedEvent
        Me._Callback?.HandleCurrentActionCaptionChangedEvent(Me, sender, e)
    End Sub

    Private Sub _Progress_ActionAdded(sender As ProgressClass, action As ProgressItem) Handles _Progress.ActionAdded
        Me._Callback?.HandleActionAdded(Me, sender, action)
    End Sub

    Private Sub _Progress_ProgressActionItemPropertyChanged(sender As Object, action As ProgressItem, e As PropertyChangedEventArgs) Handles _Progress.ProgressActionItemPropertyChanged
        Me._Callback?.HandleProgressActionItemPropertyChanged(Me, sender, action, e)
    End Sub

#End Region


    ''' <summary>
    ''' Used by the UI to send properties to the tasks before it runs
    ''' The server will use the guid to correlate with the actual tasks database
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _CallbackId As Integer

    Public Property CallbackId As Integer
        Get
            Return _CallbackId
        End Get
        Set(value As Integer)
            If Not _CallbackId.Equals(value) Then
                _CallbackId = value
                NotifyPropertyChanged(NameOf(CallbackId))
            End If
        End Set
    End Property

    Private _Callback As MyriadTaskCallbackBase

    ''' <summary>
    ''' The callback object is not serialized. CallbackId is the value that travels.
    ''' </summary>
    <JsonIgnore()>
    <IgnoreDataMember>
    Public Property Callback As MyriadTaskCallbackBase
        Get
            Return _Callback
        End Get
        Set(value As MyriadTaskCallbackBase)

            If _Callback Is Nothing OrElse Not _Callback.Equals(value) Then
                _Callback = value
                NotifyPropertyChanged(NameOf(Callback))
            End If
        End Set
    End Property


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Exceptions from the callback's Dispose are swallowed. The field is cleared only
                ' when that Dispose succeeds.
                If TypeOf Me._Callback Is IDisposable Then

                    Try
                        DirectCast(Me._Callback, IDisposable).Dispose()
                        Me._Callback = Nothing
                    Catch ex As Exception

                    End Try

                End If

                _TaskWorkload = Nothing
                TaskManager = Nothing
                _CancellationTokenSource?.Dispose()

            End If

            ' Later calls to Dispose do nothing.
            Me.disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Task Template
    ''' </summary>
    ''' <remarks></remarks>
    Public Async Function PrepareTaskAsync(params As MyriadTaskParamsBase, manager As IMyriadTaskManager) As Task(Of BooleanResult)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Only a freshly created task can be prepared. Any later call returns "Task is busy." and
        ' changes nothing.
        If Me.Status <> TaskStatusEnum.Created Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Task is busy.")
            Return New BooleanResult(False, "Task is busy.")
        End If

        SetStatus(TaskStatusEnum.Preparing)
        ' TaskManager is assigned after the Preparing status is set, so that change reaches the
        ' manager only if TaskManager was already set.
        TaskManager = manager

        ' When synchronous, the caller gets DoPrepareWorkAsync's own result. Otherwise True is
        ' returned as soon as the work is queued, and its result is kept in _TaskWorkload; if that
        ' work throws or fails while the task is still Preparing, a continuation sets Faulted.
        ' Nothing in this class moves the status to Prepared, so DoPrepareWorkAsync must do so
        ' before StartTask will accept the task.
        If PrepareTaskIsSynchronous Then
            Dim prepareResult = Await DoPrepareWorkAsync(params)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
            Return prepareResult
        End If

        _TaskWorkload = Task.Run(Function() DoPrepareWorkAsync(params), CancellationToken)
        _TaskWorkload.ContinueWith(Sub(t)
                                       If Status <> TaskStatusEnum.Preparing Then Return
                                       If t.IsFaulted Then
                                           SetStatusWithException(TaskStatusEnum.Faulted, t.Exception.GetBaseException())
                                       ElseIf Not t.Result.Result Then
                                           SetStatus(TaskStatusEnum.Faulted)
                                       End If
                                   End Sub, TaskContinuationOptions.NotOnCanceled)

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        Return New BooleanResult(True)
    End Function

    'The task workhorse.
    Private _TaskWorkload As Task(Of BooleanResult)

    ''' <summary>
    ''' called if the task status changes to cancelling. When completed, the task's status will be set to cancelled. The return
    ''' boolean state is ignored. Set to TRUE to indicate success of tear down.
    ''' </summary>
    '''
    Public Async Function CancelTaskAsync() As Task(Of BooleanResult)
        ' Once the token has been cancelled (the task has entered Cancelling through SetStatus),
        ' every later call returns False with the current status named.
        If CancellationToken.IsCancellationRequested Then
            Return New BooleanResult(False, $"Task is {Status}.")
        End If

        ' Created, Preparing, Prepared, Starting and Running fall through to cancellation.
        Select Case Status
            Case TaskStatusEnum.Cancelling
                Return New BooleanResult(True)
            Case TaskStatusEnum.Cancelled
                Return New BooleanResult(True)
            Case TaskStatusEnum.Faulted
                Return New BooleanResult(False, "Task is faulted.")
            Case TaskStatusEnum.Finished
                Return New BooleanResult(False, "Task has finished.")
        End Select

        'any other state is eligible.

        SetStatus(TaskStatusEnum.Cancelling)
        ' The Boolean from DoCancellationWorkAsync becomes the result's success flag.
        Return New BooleanResult(Await DoCancellationWorkAsync())

    End Function

#End Region

#Region "Work functions"

    ''' <summary>
    ''' Called by cancel task. typically the service param is null, unless
    ''' the call is made to the server, in which case, the service param is
    ''' set to the Server's tasking system. (can cast to  MyriadTaskManager).
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Async Function DoCancellationWorkAsync() As Task(Of Boolean)
        ' This keeps the method async without real work. An override that replaces it must set the
        ' Cancelled status itself, or the task stays in Cancelling.
        Await Task.CompletedTask
        SetStatus(TaskStatusEnum.Cancelled)

        Return True
    End Function

    ''' <summary>
    ''' implement the real task here. check for status change IsCancelling and set Success=False when complete
    ''' or FailMessage="reason" if there is a failure message associated with failing. Use the SetProgress
    ''' function to update progress to client. When finished set the task's status to finished.
    ''' </summary>
    ''' <returns></returns>
    Protected MustOverride Function DoTaskWorkAsync() As Task(Of BooleanResult)

    ''' <summary>
    ''' good place to start by creating an instace of a connection, checking the task's Data.
    ''' Use this to prep for executing the setup passing a connection of some kind. (Like a database).
    '''  exceptions are collected for the retuned result ‘there is no need to try catch in this sub.
    ''' </summary>
    ''' <returns></returns>
    Protected MustOverride Function DoPrepareWorkAsync(params As MyriadTaskParamsBase) As Task(Of BooleanResult)

#End Region

#Region "MetricsSupport"

    ' Called when the task is completing. It allows the actual task to supply useful diagnostic information
    ' upon completion. Not used for progress since that is charted elsewhere
    ' Time taken for the task will automatically be gathered for each task.
    Protected MustOverride Sub PopulateMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
#End Region

End Class

End Namespace
