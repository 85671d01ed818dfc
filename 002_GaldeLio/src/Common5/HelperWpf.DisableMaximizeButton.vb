Namespace Common5
Partial Public Module HelperWpf

    ''' <summary>Takes the maximise box off a window's title bar; the other boxes stay.</summary>
    Public Sub DisableMaximizeButton(window As Window)
        Const WS_MAXIMIZEBOX As Integer = &H10000
        ClearWindowStyle(window, WS_MAXIMIZEBOX)
    End Sub

End Module
End Namespace
