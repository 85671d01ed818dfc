' Provides an attached Boolean, FocusFirst, that moves keyboard focus to the first focusable
' element inside a control each time the control loads while the value is True. Changing the
' property hooks or unhooks the Loaded handler. The handler then queues the focus move on the
' control's dispatcher.
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace SmoothStream5
Public NotInheritable Class FocusBehavior

  ''' <summary>
  ''' Only shared members are used, and the private constructor prevents instances.
  ''' </summary>
  Private Sub New()
  End Sub

  Public Shared ReadOnly FocusFirstProperty As DependencyProperty =
      DependencyProperty.RegisterAttached("FocusFirst", GetType(Boolean), GetType(FocusBehavior),
                                          New PropertyMetadata(False, AddressOf OnFocusFirstPropertyChanged))

  Public Shared Function GetFocusFirst(control As Control) As Boolean
    Return CBool(control.GetValue(FocusFirstProperty))
  End Function

  Public Shared Sub SetFocusFirst(control As Control, value As Boolean)
    control.SetValue(FocusFirstProperty, CBool(value))
  End Sub

  Private Shared Sub OnFocusFirstPropertyChanged(obj As DependencyObject, args As DependencyPropertyChangedEventArgs)
    ' Values set on anything other than a Control, or non-Boolean values, are ignored without
    ' error.
    Dim control As Control = TryCast(obj, Control)
    If control IsNot Nothing _
    AndAlso TypeOf args.NewValue Is Boolean Then
      ' The handler is attached once while the value is True and removed when it becomes False,
      ' so it runs once on every later Loaded event while the value stays True.
      RemoveHandler control.Loaded, AddressOf OnControlLoaded
      If CBool(args.NewValue) Then
        AddHandler control.Loaded, AddressOf OnControlLoaded
      End If
    End If
  End Sub

  Private Shared Sub OnControlLoaded(sender As Object, e As RoutedEventArgs)
    Dim control As Control = TryCast(sender, Control)
    If control Is Nothing Then Return
    Try
      ' ContextIdle priority lets layout and other higher-priority work run first, so child
      ' elements exist before focus moves; any exception from the move is swallowed so a failed
      ' focus never breaks loading.
      control.Dispatcher.Invoke(Sub() control.MoveFocus(
        New System.Windows.Input.TraversalRequest(System.Windows.Input.
          FocusNavigationDirection.First)), DispatcherPriority.ContextIdle)
    Catch ex As Exception
    End Try
  End Sub
End Class
End Namespace
