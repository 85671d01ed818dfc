Imports System.Windows.Interop

Namespace Common5
Partial Public Module HelperWpf

    ''' <summary>Takes the maximise box off a window's title bar; the other boxes stay.</summary>
    Public Sub DisableMaximizeButton(window As Window)
        Const GWL_STYLE As Integer = -16
        Const WS_MAXIMIZEBOX As Integer = &H10000
        Dim apply = Sub()
                        Dim handle = New WindowInteropHelper(window).Handle
                        SetWindowLong(handle, GWL_STYLE, GetWindowLong(handle, GWL_STYLE) And Not WS_MAXIMIZEBOX)
                    End Sub
        If New WindowInteropHelper(window).Handle <> IntPtr.Zero Then apply() Else AddHandler window.SourceInitialized, Sub() apply()
    End Sub

End Module
End Namespace
