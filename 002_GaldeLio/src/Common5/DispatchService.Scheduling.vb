Imports System.Windows

Namespace Common5
''' <summary>
''' Runs work on the UI thread: at once when already on it (or when there is no WPF application,
''' as in a service or a test), otherwise through the application's dispatcher, waiting for it.
''' </summary>
Partial Public Class DispatchService

    Public Shared Sub Invoke(action As Action)
        If action Is Nothing Then Return
        Dim dispatcher = Application.Current?.Dispatcher
        If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
            action()
        Else
            dispatcher.Invoke(action)
        End If
    End Sub

End Class
End Namespace
