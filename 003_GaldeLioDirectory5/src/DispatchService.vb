Imports System.Windows
Imports System.Windows.Threading

Module DispatchService

    ''' <summary>
    ''' Runs the action inline when there is no application or dispatcher, or the caller is already
    ''' on the dispatcher thread; otherwise blocks until the dispatcher thread has run it.
    ''' </summary>
    Public Sub Invoke(ByVal action As Action)
        Dim currentDispatcher As Dispatcher = Application.Current?.Dispatcher
        If currentDispatcher Is Nothing OrElse currentDispatcher.CheckAccess() Then
            action.Invoke()
            Return
        End If
        currentDispatcher.Invoke(action)
    End Sub

    ''' <summary>
    ''' Unlike Invoke, does nothing at all when Application.Current is Nothing; from another thread
    ''' it queues the action and returns without waiting.
    ''' </summary>
    Public Sub InvokeAsync(ByVal action As Action)
        If Application.Current IsNot Nothing Then
            Dim currentDispatcher As Dispatcher = Application.Current.Dispatcher
            If currentDispatcher Is Nothing OrElse currentDispatcher.CheckAccess() Then
                action.Invoke()
                Return
            End If
            currentDispatcher.InvokeAsync(action)
        End If
    End Sub

    ''' <summary>
    ''' Awaitable form of InvokeAsync: the returned task completes once the action has run, inline
    ''' or on the dispatcher thread.
    ''' </summary>
    Public Async Function InvokeAsyncFn(ByVal action As Action) As Task
        If Application.Current IsNot Nothing Then
            Dim currentDispatcher As Dispatcher = Application.Current.Dispatcher
            If currentDispatcher Is Nothing OrElse currentDispatcher.CheckAccess() Then
                action.Invoke()
            Else
                Await currentDispatcher.InvokeAsync(action)
            End If
        End If
    End Function

End Module
