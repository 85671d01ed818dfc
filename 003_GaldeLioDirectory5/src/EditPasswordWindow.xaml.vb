' Collects a new password with its confirmation, closing with a true result only when both match
' and, unless blank passwords are allowed, the password is not blank; Cancel returns false.
Imports System.Windows
Imports System.Windows.Markup

Public Class EditPasswordWindow
    ''' <summary>
    ''' Set by the caller before showing; when True, empty or whitespace-only passwords pass
    ''' validation.
    ''' </summary>
    Friend AllowBlankPasswords As Boolean

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If AllowBlankPasswords = False AndAlso String.IsNullOrWhiteSpace(NewPasswordBox.Password) Then
            MessageBox.Show("The new password cannot be blank.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        ElseIf String.Compare(NewPasswordBox.Password, ConfirmNewPasswordBox.Password) <> 0 Then
            MessageBox.Show("The new password and the confirmation do not match.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            DialogResult = True
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private Sub EditPasswordWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Makes bindings in this window format values using the current thread culture.
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub
End Class
