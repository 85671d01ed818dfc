' Stand-in for the Xceed Extended WPF Toolkit's AutoSelectTextBox: a text box that selects all of
' its text when it takes the keyboard focus, while its AutoSelectBehavior is OnFocus.
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Xceed.Wpf.Toolkit

    Public Enum AutoSelectBehavior
        Never
        OnFocus
    End Enum

    Public Class AutoSelectTextBox
        Inherits TextBox

        Public Property AutoSelectBehavior As AutoSelectBehavior = AutoSelectBehavior.OnFocus

        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            If AutoSelectBehavior = AutoSelectBehavior.OnFocus Then SelectAll()
        End Sub

    End Class

End Namespace
