' Runs an action on the WPF application's dispatcher thread. It calls the action directly when
' there is no dispatcher or the caller already holds it. Otherwise it hands the action over
' synchronously, as fire-and-forget, or as an awaitable task.
Imports System.Windows
Imports System.Windows.Threading

Namespace SmoothStream5
Public Module DispatchService
  Public Sub Invoke(action As Action)
    Dim currentDispatcher As System.Windows.Threading.Dispatcher = Application.Current?.Dispatcher
    If currentDispatcher Is Nothing OrElse currentDispatcher.CheckAccess() Then
      action.Invoke()
    Else
      currentDispatcher.Invoke(action)
    End If
  End Sub

  Public Sub InvokeAsync(action As Action)
    ' Unlike Invoke, both async forms skip the action entirely when no Application object exists.
    If Application.Current Is Nothing Then Return
    Dim currentDispatcher As System.Windows.Threading.Dispatcher = Application.Current?.Dispatcher
    If currentDispatcher Is Nothing OrElse currentDispatcher.CheckAccess() Then
      action.Invoke()
    Else
      currentDispatcher.InvokeAsync(action)
    End If
  End Sub

  Public Async Function InvokeAsyncFn(action As Action) As Task
    If Application.Current Is Nothing Then Return
    Dim currentDispatcher As System.Windows.Threading.Dispatcher = Application.Current?.Dispatcher
    If currentDispatcher Is Nothing OrElse currentDispatcher.CheckAccess() Then
      action.Invoke()
    Else
      Await currentDispatcher.InvokeAsync(action)
    End If
  End Function
End Module
End Namespace
