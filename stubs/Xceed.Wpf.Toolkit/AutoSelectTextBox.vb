' Stand-in for the Xceed Extended WPF Toolkit's AutoSelectTextBox: a text box that selects all of
' its text when it takes the keyboard focus.
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Xceed.Wpf.Toolkit

    Public Class AutoSelectTextBox
        Inherits TextBox

        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            SelectAll()
        End Sub

    End Class

End Namespace
