Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Attached behavior: setting FocusFirst to True on a control moves keyboard focus to its first
''' focusable element once the control has loaded.
''' </summary>
Public NotInheritable Class FocusBehavior

    ' ReSharper disable once InconsistentNaming
    Public Shared ReadOnly FocusFirstProperty As _
        DependencyProperty = DependencyProperty.RegisterAttached("FocusFirst", _
                                               GetType(Boolean), _
                                               GetType(FocusBehavior), _
                                               New PropertyMetadata(False, AddressOf OnFocusFirstPropertyChanged))

    Private Sub New()
    End Sub

    Public Shared Function GetFocusFirst(ByVal control As Control) As Boolean
        Return CBool(control.GetValue(FocusFirstProperty))
    End Function

    Public Shared Sub SetFocusFirst(ByVal control As Control, ByVal value As Boolean)
        control.SetValue(FocusFirstProperty, value)
    End Sub

    Private Shared Sub OnFocusFirstPropertyChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(obj, Control)
        If control IsNot Nothing AndAlso TypeOf args.NewValue Is Boolean Then
            ' Removing before adding keeps exactly one Loaded handler however often True is set,
            ' and setting False just detaches it.
            RemoveHandler control.Loaded, AddressOf OnControlLoaded
            If CBool(args.NewValue) Then AddHandler control.Loaded, AddressOf OnControlLoaded
        End If
    End Sub

    Private Shared Sub OnControlLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim control = DirectCast(sender, Control)
        Try
            ' Invoke at ContextIdle priority waits until higher-priority work such as layout and
            ' rendering is processed, so child elements exist when MoveFocus runs; any failure is
            ' swallowed and focus stays where it was.
            control.Dispatcher.Invoke(Sub() control.MoveFocus(New TraversalRequest(FocusNavigationDirection.First)), DispatcherPriority.ContextIdle)
        Catch ex As Exception
        End Try
    End Sub

End Class
