' How a command or event handler was invoked (the views report it with their metrics).
Partial Public Class DbCoreShared

    ''' <summary>
    ''' What invoked a command or event handler
    ''' </summary>
    Public Enum DelegateCommandCallerTypeEnum
        Code = 0
        Button = 1
        Keyboard = 2
        Mouse = 3
        Menu = 4
        Touch = 5
    End Enum

    ''' <summary>
    ''' Works out from the call stack (taken just after entering the handler) what invoked it: the
    ''' first input or control frame found decides
    ''' </summary>
    Public Shared Function GetDelegateCommandCallerType(stackTrace As StackTrace) As DelegateCommandCallerTypeEnum
        If stackTrace Is Nothing Then Return DelegateCommandCallerTypeEnum.Code
        For Each frame As StackFrame In stackTrace.GetFrames()
            Dim typeName As String = frame.GetMethod()?.DeclaringType?.FullName
            If typeName Is Nothing Then Continue For
            Select Case True
                Case typeName.StartsWith("System.Windows.Input.Keyboard"), typeName.EndsWith("KeyBinding"), typeName.StartsWith("System.Windows.Input.KeyGesture")
                    Return DelegateCommandCallerTypeEnum.Keyboard
                Case typeName.StartsWith("System.Windows.Input.Stylus"), typeName.StartsWith("System.Windows.Input.Touch")
                    Return DelegateCommandCallerTypeEnum.Touch
                Case typeName.StartsWith("System.Windows.Controls.MenuItem"), typeName.StartsWith("System.Windows.Controls.ContextMenu")
                    Return DelegateCommandCallerTypeEnum.Menu
                Case typeName.StartsWith("System.Windows.Controls.Primitives.ButtonBase"), typeName.StartsWith("System.Windows.Controls.Button")
                    Return DelegateCommandCallerTypeEnum.Button
                Case typeName.StartsWith("System.Windows.Input.Mouse"), typeName.EndsWith("MouseBinding")
                    Return DelegateCommandCallerTypeEnum.Mouse
            End Select
        Next
        Return DelegateCommandCallerTypeEnum.Code
    End Function

End Class
