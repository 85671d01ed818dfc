Imports System.Windows.Threading

Namespace Common5
''' <summary>
''' Shows the wait cursor over the application while it is in use: Using New WaitCursor … End
''' Using. Setting DisableCursorOverride gives the normal cursor back early, e.g. before a message
''' box is shown.
''' </summary>
Public Class WaitCursor
    Implements IDisposable

    Private ReadOnly _Dispatcher As Dispatcher = Application.Current?.Dispatcher
    ' Kept as Object so that classes holding a WaitCursor field load without WPF.
    Private _PreviousCursor As Object
    Private _DisableCursorOverride As Boolean

    Public Sub New()
        Invoke(Sub() _PreviousCursor = Mouse.OverrideCursor)
        Invoke(Sub() Mouse.OverrideCursor = Cursors.Wait)
    End Sub

    Public Property DisableCursorOverride As Boolean
        Get
            Return _DisableCursorOverride
        End Get
        Set(value As Boolean)
            If value = _DisableCursorOverride Then Return
            _DisableCursorOverride = value
            Invoke(Sub() Mouse.OverrideCursor = If(value, CType(_PreviousCursor, Cursor), Cursors.Wait))
        End Set
    End Property

    Private Sub Invoke(action As Action)
        If _Dispatcher Is Nothing OrElse _Dispatcher.CheckAccess() Then action() Else _Dispatcher.Invoke(action)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DisableCursorOverride = True
    End Sub
End Class
End Namespace
