Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>Values of nIndex for GetWindowLong.</summary>
Public Enum GetWindowLongFlagsEnum
    GWL_STYLE = -16
End Enum

''' <summary>
''' The user32 calls that hand tweets on to other windows. Mono has no user32: there the same calls
''' go through Mono's own WinForms message handling, which reaches the windows of this process only.
''' </summary>
Friend NotInheritable Class NativeMethods

    Private Shared ReadOnly IsWindows As Boolean = (Environment.OSVersion.Platform = PlatformID.Win32NT)

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLongWin32(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessageWin32(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>Returns the window's value at nIndex, or 0 when there is no such window.</summary>
    Friend Shared Function GetWindowLong(ByVal hWnd As Integer, ByVal nIndex As GetWindowLongFlagsEnum) As Integer

        If IsWindows Then Return GetWindowLongWin32(New IntPtr(hWnd), nIndex)

        ' Mono: a window of this process, whose style is that of its CreateParams.
        Dim theWindow As Control = Control.FromHandle(New IntPtr(hWnd))
        If theWindow Is Nothing OrElse theWindow.IsDisposed Then Return 0

        Dim Params As CreateParams = CType(GetType(Control).GetProperty("CreateParams", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(theWindow), CreateParams)
        Return Params.Style

    End Function

    ''' <summary>Sends a message to a window and returns once it has been handled.</summary>
    Friend Shared Function SendMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

        If IsWindows Then Return SendMessageWin32(New IntPtr(hWnd), Msg, wParam, lParam)

        ' Mono: its window system driver (XplatUI) delivers the message to the window's WndProc,
        ' on the thread that owns that window.
        Dim Args As Object() = {Message.Create(New IntPtr(hWnd), Msg, wParam, lParam)}
        GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("SendMessage", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, {GetType(Message).MakeByRefType}, Nothing).Invoke(Nothing, Args)
        Return CType(Args(0), Message).Result

    End Function

End Class
