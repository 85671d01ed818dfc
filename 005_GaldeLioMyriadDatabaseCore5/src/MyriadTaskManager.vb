Imports System.ComponentModel
Imports System.Windows.Threading
Imports GaldeLio.MyriadCore5.Connections.Responses

''' <summary>
''' This holds background tasks in a single list guarded by _TasksLockObject. A dispatcher timer
''' sweeps out old idle tasks.
''' </summary>
Public Class MyriadTaskManager
    Implements MyriadTasks.IMyriadTaskManager, INotifyPropertyChanged

    Private ReadOnly _Tasks As New List(Of MyriadTasks.MyriadTaskBase)
    Private ReadOnly _TasksLockObject As New Object
    ' Prepared and Cancelling count as running. Created, Finished, Faulted and Cancelled
    ' tasks do not block Shutdown.
    Private Shared ReadOnly _RunningStates As MyriadTasks.MyriadTaskBase.TaskStatusEnum() = {MyriadTasks.MyriadTaskBase.TaskStatusEnum.Starting, MyriadTasks.MyriadTaskBase.TaskStatusEnum.Running,
                                   MyriadTasks.MyriadTaskBase.TaskStatusEnum.Preparing, MyriadTasks.MyriadTaskBase.TaskStatusEnum.Prepared,
                                   MyriadTasks.MyriadTaskBase.TaskStatusEnum.Cancelling}
    Private ReadOnly _Dispatcher As Dispatcher
    Private ReadOnly _AppLog As MyriadMediaEngineCore5.AppLog
    Private ReadOnly _Timer As DispatcherTimer
    ''' <summary>
    ''' This is the age limit in hours that Sweepup applies. It stays 24 unless the second
    ''' constructor sets it.
    ''' </summary>
    Private ReadOnly _CleanupFreqHours As Integer = 24

    Public Sub New(dispatcher As Dispatcher, appLog As MyriadMediaEngineCore5.AppLog)
        _Dispatcher = dispatcher
        _AppLog = appLog
        ' The timer belongs to the given dispatcher, so Tick and therefore Sweepup run on that
        ' dispatcher's thread, once a minute.
        _Timer = New DispatcherTimer(DispatcherPriority.Normal, _Dispatcher) With {.Interval = TimeSpan.FromMinutes(1)}
        AddHandler _Timer.Tick, AddressOf TimerTick
        _Timer.Start()
    End Sub

    Public Sub New(dispatcher As Dispatcher, appLog As MyriadMediaEngineCore5.AppLog, cleanupFrequencyHours As Integer)
        ' The chained constructor has already started the timer. Its first tick is a minute
        ' away, so the limit below is set before Sweepup first reads it.
        Me.New(dispatcher, appLog)
        _CleanupFreqHours = ToRange(cleanupFrequencyHours, 1, 24)
    End Sub

#Region " INotifyPropertyChanged Implementation "

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region " IMyriadTaskManager Implementation "

    Public Event TaskAdded(sender As Object, e As MyriadTasks.MyriadTaskEventArgs) Implements MyriadTasks.IMyriadTaskManager.TaskAdded

    Public Event TasksRemoved(sender As Object, e As MyriadTasks.MyriadTaskEventArgs) Implements MyriadTasks.IMyriadTaskManager.TasksRemoved

    Public Event TaskProgress(sender As Object, e As ProgressChangedEventArgs) Implements MyriadTasks.IMyriadTaskManager.TaskProgress

    ''' <summary>
    ''' Returns the <see cref="MyriadTasks.MyriadTaskBase">Task</see> whose <see cref="MyriadTasks.MyriadTaskBase.TaskGuid"/> is equal to
    ''' <b>taskGuid</b>. Note that this method does not initiate the <see cref="MyriadTasks.MyriadTaskBase">Task</see>.
    ''' </summary>
    ''' <param name="taskGuid">The <see cref="Guid"/> of the requested <see cref="MyriadTasks.MyriadTaskBase">Task</see>.</param>
    ''' <returns>The <see cref="MyriadTasks.MyriadTaskBase">Task</see> whose <see cref="MyriadTasks.MyriadTaskBase.TaskGuid"/> is equal to
    ''' <b>taskGuid</b>.</returns>
    Public Function GetTaskByGuid(taskGuid As Guid) As MyriadTasks.MyriadTaskBase Implements MyriadTasks.IMyriadTaskManager.GetTaskByGuid
        SyncLock _TasksLockObject
            ' This returns Nothing when no task has this Guid.
            Return _Tasks.Where(Function(tsk) Equals(tsk.TaskGuid, taskGuid)).FirstOrDefault()
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a list of all <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects whose <see cref="MyriadTasks.MyriadTaskBase.CreatorContactReference">Creator Contact Reference</see> values
    ''' are equal to <b>contactReference</b>.
    ''' This method does not initiate any <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects.
    ''' </summary>
    ''' <param name="contactReference">The <see cref="P:GaldeLio.MyriadCore5.MyriadUser.ContactReference"/> value of the requested <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects.</param>
    ''' <returns>A list of all <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects whose <see cref="MyriadTasks.MyriadTaskBase.CreatorContactReference">Creator Contact Reference</see> values
    ''' are equal to <b>contactReference</b>.</returns>
    Public Function GetTasksByContactReference(contactReference As Integer) As List(Of MyriadTasks.MyriadTaskBase) Implements MyriadTasks.IMyriadTaskManager.GetTasksByContactReference
        SyncLock _TasksLockObject
            ' This returns an empty list, never Nothing, when nothing matches. The list is a
            ' copy, so callers can enumerate it without holding the lock.
            Return _Tasks.Where(Function(tsk) tsk.CreatorContactReference = contactReference).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a list of all <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects present in this manager.
    ''' </summary>
    ''' <returns>A list of all <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects present in this manager.</returns>
    Public Function GetAllTasks() As List(Of MyriadTasks.MyriadTaskBase) Implements MyriadTasks.IMyriadTaskManager.GetAllTasks
        SyncLock _TasksLockObject
            ' This is a copy taken under the lock, so adding or removing tasks later does not
            ' disturb a caller's enumeration.
            Return _Tasks.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes all objects that have transitioned into a <see cref="MyriadTasks.MyriadTaskBase.TaskStatusEnum.Finished">Finished</see>, <see cref="MyriadTasks.MyriadTaskBase.TaskStatusEnum.Faulted">Faulted</see>
    ''' or <see cref="MyriadTasks.MyriadTaskBase.TaskStatusEnum.Cancelled">Cancelled</see> status.
    ''' </summary>
    ''' <returns>Always <b>True</b>.</returns>
    Public Function RemoveAllFinishedTasks() As Boolean Implements MyriadTasks.IMyriadTaskManager.RemoveAllFinishedTasks
        ' The list is only allocated once a task is removed. IsValueCreated below then tells
        ' whether there is anything to dispose or report, so an empty sweep raises no event.
        Dim removedTasks As New Lazy(Of List(Of MyriadTasks.MyriadTaskBase))
        SyncLock _TasksLockObject
            ' The loop runs backwards so that removing an entry does not shift the indexes
            ' still to be visited.
            For i = _Tasks.Count - 1 To 0 Step -1
                Dim tsk = _Tasks(i)
                Select Case tsk.Status
                    Case Is = MyriadTasks.MyriadTaskBase.TaskStatusEnum.Finished,
                        MyriadTasks.MyriadTaskBase.TaskStatusEnum.Faulted, MyriadTasks.MyriadTaskBase.TaskStatusEnum.Cancelled
                        removedTasks.Value.Add(tsk)
                        _Tasks.Remove(tsk)
                End Select
            Next
        End SyncLock
        ' Dispose and the event run after the lock is released. This keeps handlers, which may
        ' call back into the manager, from holding up other threads waiting for the lock.
        If removedTasks.IsValueCreated Then
            For Each tsk In removedTasks.Value
                tsk.Dispose()
            Next
            RaiseEvent TasksRemoved(Me, New MyriadTasks.MyriadTaskEventArgs(removedTasks.Value))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns a list of all <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects, whose type is equal to
    ''' <see cref="T"/> (or one of its children), currently present in this manager.
    ''' </summary>
    ''' <typeparam name="T">The type of the <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects requested.</typeparam>
    ''' <returns>A list of all <see cref="MyriadTasks.MyriadTaskBase">Task</see> objects of type <see cref="T"/>
    ''' (or one of its children) currently present in this manager.</returns>
    Public Function GetAllTasksOfType(Of T As MyriadTasks.MyriadTaskBase)() As List(Of T) Implements MyriadTasks.IMyriadTaskManager.GetAllTasksOfType
        SyncLock _TasksLockObject
            Return _Tasks.OfType(Of T)().ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Raises the <see cref="TaskProgress"/> event on behalf of the specified <see cref="MyriadTasks.MyriadTaskBase">Task</see>.
    ''' </summary>
    ''' <param name="sender">A reference to the <see cref="MyriadTasks.MyriadTaskBase">Task</see> raising the event.</param>
    ''' <param name="e">A <see cref="ProgressChangedEventArgs">ProgressChangedEventArgs</see> object describing the progress change.</param>
    Public Sub TaskProgressChanged(sender As MyriadTasks.MyriadTaskBase, e As System.ComponentModel.ProgressChangedEventArgs) Implements MyriadTasks.IMyriadTaskManager.TaskProgressChanged
        ' The task, not the manager, is passed as sender. The event runs on the thread that
        ' calls this method.
        RaiseEvent TaskProgress(sender, e)
    End Sub

    ''' <summary>
    ''' Returns an Integer number representing the number of tasks currently running in this Manager.
    ''' </summary>
    ''' <returns>An Integer number representing the number of tasks currently running in this Manager.</returns>
    Public Function GetRunningTasksCount() As Integer Implements MyriadTasks.IMyriadTaskManager.GetRunningTasksCount
        SyncLock _TasksLockObject
            Return _Tasks.Where(Function(t) _RunningStates.Contains(t.Status)).Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Allows the manager to dispose objects when the application closes, or throw an <see cref="InvalidOperationException">Error</see> if some tasks are still running.
    ''' </summary>
    Public Sub Shutdown() Implements MyriadTasks.IMyriadTaskManager.Shutdown
        Dim runningTaskExample As MyriadTasks.MyriadTaskBase = Nothing
        Dim runningCount As Integer
        SyncLock _TasksLockObject
            ' The count and the disposal are done under one lock, so no task can be added
            ' between the check and the Dispose calls.
            runningCount = GetRunningTasksCount()
            If runningCount = 0 Then
                For Each tsk In _Tasks
                    ' Null entries are skipped rather than disposed.
                    If tsk IsNot Nothing Then
                        tsk.Dispose()
                    End If
                Next
            ElseIf runningCount = 1 Then
                runningTaskExample = _Tasks.First(Function(t) _RunningStates.Contains(t.Status))
            End If
        End SyncLock
        ' The exceptions are thrown after the lock is released. In that case the timer is left
        ' running and the sweeping carries on.
        If runningCount > 1 Then
            Throw New InvalidOperationException(String.Format("Cannot shutdown as there are {0} tasks currently running.", runningCount))
        ElseIf runningCount = 1 Then
            Throw New InvalidOperationException(String.Format("Cannot shutdown as there is a task running ({0}).", runningTaskExample.Summary))
        End If
        ' The timer is only stopped when no task was counted as running.
        RemoveHandler _Timer.Tick, AddressOf TimerTick
        _Timer.Stop()
    End Sub

#End Region

#Region " Timer Tick Handling "

    Public Sub Sweepup() Implements MyriadTasks.IMyriadTaskManager.Sweepup
        Dim removedTasks As New List(Of MyriadTasks.MyriadTaskBase)
        SyncLock _TasksLockObject
            If _Tasks.Count = 0 Then Exit Sub
            ' The loop runs backwards for the same reason as in RemoveAllFinishedTasks. Null
            ' entries are dropped without an event.
            For i = _Tasks.Count - 1 To 0 Step -1
                Dim myTsk As MyriadTasks.MyriadTaskBase = _Tasks(i)
                If myTsk Is Nothing Then
                    _Tasks.RemoveAt(i)
                    Continue For
                End If
                Select Case myTsk.Status
                    Case MyriadTasks.MyriadTaskBase.TaskStatusEnum.Created,
                        MyriadTasks.MyriadTaskBase.TaskStatusEnum.Prepared,
                        MyriadTasks.MyriadTaskBase.TaskStatusEnum.Finished,
                        MyriadTasks.MyriadTaskBase.TaskStatusEnum.Cancelled,
                        MyriadTasks.MyriadTaskBase.TaskStatusEnum.Faulted

                        ' Only idle or ended tasks are swept. Starting, Running, Preparing and
                        ' Cancelling tasks stay whatever their age. With a 24 hour limit, a task
                        ' created at 08:00 UTC is removed at the first tick after 08:00 UTC the
                        ' next day. The comparison is strict, so exactly 24 hours is not yet old
                        ' enough.
                        If myTsk.CreatedDateTimeUtc + TimeSpan.FromHours(_CleanupFreqHours) < Date.UtcNow Then
                            ___BRDebug.Append2(DebugMode.Info, $"Removing task ({myTsk.SubTitle}, {myTsk.Summary}) as it was created more than {_CleanupFreqHours} hours ago")
                            _Tasks.RemoveAt(i)
                            removedTasks.Add(myTsk)
                        End If
                End Select
            Next
        End SyncLock
        For Each myTsk In removedTasks
            myTsk.Dispose()
            ' One TasksRemoved event is raised per task here, whereas
            ' RemoveAllFinishedTasks raises a single event for the whole batch.
            RaiseEvent TasksRemoved(Me, New MyriadTasks.MyriadTaskEventArgs({myTsk}))
        Next
    End Sub

    Private Sub TimerTick(sender As Object, e As EventArgs)
        ' The timer is stopped for the sweep and restarted afterwards, so a slow sweep or slow
        ' Dispose calls cannot stack up further ticks. The next minute is counted from the end
        ' of the sweep.
        _Timer.Stop()
        Sweepup()
        _Timer.Start()
    End Sub

#End Region

#Region " Add / Remove Task Objects "

    ''' <summary>
    ''' Asynchronously adds a <see cref="MyriadTasks.MyriadTaskBase">Task</see> to this Manager and raises the <see cref="TaskAdded"/> event.
    ''' Returns a <see cref="BooleanResult">Result Object</see> representing whether the operation was successful.
    ''' </summary>
    ''' <param name="myriadTask">A reference to the <see cref="MyriadTasks.MyriadTaskBase">Task</see> to add to this Manager.</param>
    ''' <returns>A <see cref="BooleanResult">Result Object</see> representing whether the operation was successful.</returns>
    Public Async Function AddNewTaskAsync(myriadTask As MyriadTasks.MyriadTaskBase) As Task(Of BooleanResult) Implements MyriadTasks.IMyriadTaskManager.AddNewTaskAsync
        ' Awaiting a completed task continues at once, so the body runs synchronously on the
        ' caller's thread. Because this is an Async Function, the exception for a null task
        ' comes back inside the returned Task rather than being thrown straight from the call.
        Await Task.CompletedTask
        If myriadTask Is Nothing Then Throw New ArgumentException("myriadTask")
        ' The dispatcher is set before the task enters the list, so no observer sees the task
        ' without it.
        myriadTask.Dispatcher = Me._Dispatcher
        SyncLock _TasksLockObject
            Me._Tasks.Add(myriadTask)
        End SyncLock
        RaiseEvent TaskAdded(Me, New MyriadTasks.MyriadTaskEventArgs({myriadTask}))
        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' Asynchronously cancels a running <see cref="MyriadTasks.MyriadTaskBase">Task</see> if found and if <see cref="MyriadTasks.MyriadTaskBase.CanBeCancelled"/> is
    ''' <b>True</b>. Returns a <see cref="BooleanResult">Result Object</see> representing whether the operation was successful.
    ''' </summary>
    ''' <param name="taskGuid">The <see cref="Guid">Task UID</see> of the task to cancel.</param>
    ''' <returns>A <see cref="BooleanResult">Result Object</see> representing whether the operation was successful.</returns>
    Public Async Function CancelTaskAsync(taskGuid As Guid) As Task(Of BooleanResult) Implements MyriadTasks.IMyriadTaskManager.CancelTaskAsync
        Dim myriadTask As MyriadTasks.MyriadTaskBase
        SyncLock _TasksLockObject
            myriadTask = _Tasks.Where(Function(tsk) Equals(tsk.TaskGuid, taskGuid)).FirstOrDefault()
            If myriadTask Is Nothing Then
                Return New BooleanResult(False, "Task not found.")
            ElseIf Not myriadTask.CanBeCancelled Then
                Return New BooleanResult(False, "This Task cannot be cancelled.")
            End If
        End SyncLock
        ' The task is cancelled outside the lock because VB does not allow Await inside
        ' SyncLock. The Return statements above leave the lock on their way out.
        Return Await myriadTask.CancelTaskAsync()
    End Function

    ''' <summary>
    ''' Asynchronously disposes of a <see cref="MyriadTasks.MyriadTaskBase">Task</see> if found, and raises the <see cref="TasksRemoved"/> event.
    ''' If the Task is still Running, fails and returns an Error.
    ''' Returns a <see cref="BooleanResult">Result Object</see> representing whether the operation was successful.
    ''' </summary>
    ''' <param name="taskGuid">The <see cref="Guid">Task UID</see> of the task to remove.</param>
    ''' <returns>A <see cref="BooleanResult">Result Object</see> representing whether the operation was successful.</returns>
    Public Async Function RemoveTaskAsync(taskGuid As Guid) As Task(Of BooleanResult) Implements MyriadTasks.IMyriadTaskManager.RemoveTaskAsync
        Await Task.CompletedTask
        Dim myriadTask As MyriadTasks.MyriadTaskBase
        Dim result As BooleanResult
        SyncLock _TasksLockObject
            ' Created and Prepared tasks are refused as "still running", just like tasks that
            ' are actually running.
            myriadTask = _Tasks.Where(Function(tsk) Equals(tsk.TaskGuid, taskGuid)).FirstOrDefault()
            If myriadTask Is Nothing Then
                result = New BooleanResult(False, "Task not found.")
            ElseIf myriadTask.Status = MyriadTasks.MyriadTaskBase.TaskStatusEnum.Finished OrElse
                myriadTask.Status = MyriadTasks.MyriadTaskBase.TaskStatusEnum.Faulted OrElse
                myriadTask.Status = MyriadTasks.MyriadTaskBase.TaskStatusEnum.Cancelled Then
                _Tasks.Remove(myriadTask)
                result = New BooleanResult(True)
            Else
                result = New BooleanResult(False, "Task still running")
            End If
        End SyncLock
        ' The task is disposed and reported only after it has left the list and the lock has
        ' been released.
        If result.Result Then
            myriadTask.Dispose()
            RaiseEvent TasksRemoved(Me, New MyriadTasks.MyriadTaskEventArgs({myriadTask}))
        End If
        Return result
    End Function

#End Region

#Region " Status Change Handling "

    ''' <summary>
    ''' Asynchronous method that handles a Task Status Change and removes it from the Tasks List
    ''' if <see cref="MyriadTasks.MyriadTaskBase.AutoRemoveOnFailed"/> is <b>True</b> and the Task
    ''' is <see cref="MyriadTasks.MyriadTaskBase.TaskStatusEnum.Faulted">Faulted</see>, or
    ''' <see cref="MyriadTasks.MyriadTaskBase.AutoRemoveOnCompletion"/> is <b>True</b> and the Task
    ''' is <see cref="MyriadTasks.MyriadTaskBase.TaskStatusEnum.Finished">Finished</see>, or
    ''' <see cref="MyriadTasks.MyriadTaskBase.AutoRemoveOnCancelled"/> is <b>True</b> and the Task
    ''' is <see cref="MyriadTasks.MyriadTaskBase.TaskStatusEnum.Cancelled">Cancelled</see>.
    ''' </summary>
    ''' <param name="sender">A reference to the <see cref="MyriadTasks.MyriadTaskBase">Task</see> changing Status.</param>
    ''' <param name="e">A new <see cref="MyriadTasks.MyriadTaskStatusEventArgs">MyriadTaskStatusEventArgs</see> object describing the Status change.</param>
    Public Async Sub TaskStatusChanged(sender As MyriadTasks.MyriadTaskBase, e As MyriadTasks.MyriadTaskStatusEventArgs) Implements MyriadTasks.IMyriadTaskManager.TaskStatusChanged
        ' As an Async Sub this returns to the caller at its first real await. Exceptions from
        ' it cannot be caught by the caller.
        Await Task.CompletedTask
        ' Statuses other than Faulted, Finished and Cancelled are ignored here.
        Select Case e.Status
            Case MyriadTasks.MyriadTaskBase.TaskStatusEnum.Faulted
                Dim logFault As New MyriadMediaEngineCore5.AppLogItemStruct(MyriadMediaEngineCore5.AppLogItemStruct.SourceTypeEnum.General, "",
                    $"'{sender.CreatorLoginName}': FAULTED: {sender.Title} {sender.SubTitle} {sender?.TaskResult?.ToString()}")
                _AppLog?.Add(logFault)
                ' Automatic removal goes through RemoveTaskAsync, so the same status check,
                ' disposal and TasksRemoved event apply. Its result is discarded.
                If sender.AutoRemoveOnFailed Then
                    Await RemoveTaskAsync(sender.TaskGuid)
                End If
            Case MyriadTasks.MyriadTaskBase.TaskStatusEnum.Finished
                Dim logComp As New MyriadMediaEngineCore5.AppLogItemStruct(MyriadMediaEngineCore5.AppLogItemStruct.SourceTypeEnum.General, "",
                    $"'{sender.CreatorLoginName}': Finished {sender.Title} {sender.SubTitle} {sender?.TaskResult?.ToString()}")
                _AppLog?.Add(logComp)
                If sender.AutoRemoveOnCompletion Then
                    Await RemoveTaskAsync(sender.TaskGuid)
                End If
            Case MyriadTasks.MyriadTaskBase.TaskStatusEnum.Cancelled
                Dim logComp As New MyriadMediaEngineCore5.AppLogItemStruct(MyriadMediaEngineCore5.AppLogItemStruct.SourceTypeEnum.General, "",
                    $"'{sender.CreatorLoginName}': CANCELLED: {sender.Title} {sender.SubTitle} {sender?.TaskResult?.ToString()}")
                _AppLog?.Add(logComp)
                If sender.AutoRemoveOnCancelled Then
                    Await RemoveTaskAsync(sender.TaskGuid)
                End If
        End Select
    End Sub

#End Region

End Class
