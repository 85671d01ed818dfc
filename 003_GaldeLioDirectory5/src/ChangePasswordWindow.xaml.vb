Imports System.Windows

Public Class ChangePasswordWindow

    ''' <summary>
    ''' Backing field for ViewModel; WithEvents lets handlers in this class subscribe to the view
    ''' model's events.
    ''' </summary>
    Private WithEvents _ViewModel As ChangePasswordViewModel

    ''' <summary>
    ''' Setting the view model also makes it MainGrid's data context, so bindings in the grid
    ''' resolve against it; assign it before the OK button is clicked.
    ''' </summary>
    Public Property ViewModel As ChangePasswordViewModel
        Set(value As ChangePasswordViewModel)
            _ViewModel = value
            MainGrid.DataContext = _ViewModel
        End Set
        Get
            Return _ViewModel
        End Get
    End Property

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Each failed check throws an ArgumentException, so the first rule broken ends the
        ' sequence and its message is shown below; SetPassword runs only if every check passes.
        Try
            ' The stored password is checked against an MD5 hash of what was typed.
            If Not _ViewModel.Contact.ValidatePassword(CreateMd5Hash(CurrentPasswordBox.Password)) Then
                Throw New ArgumentException("The current password is incorrect.")
            End If

            If Md5IsSame(CurrentPasswordBox.Password, CreateMd5Hash(NewPasswordBox.Password).ToLower) Then
                Throw New ArgumentException("The new password is the same as the existing password.")
            End If

            ' Blank or whitespace-only new passwords are rejected only when the view model
            ' disallows blanks.
            If Not ViewModel.AllowBlankPasswords _
               AndAlso String.IsNullOrWhiteSpace(NewPasswordBox.Password) Then
                Throw New ArgumentException("The new password cannot be blank.")
            End If

            ' Case-sensitive comparison under the current culture, so "Abc" and "abc" do not
            ' match.
            If String.Compare(NewPasswordBox.Password, ConfirmNewPasswordBox.Password, False, Globalization.CultureInfo.CurrentCulture) <> 0 Then
                Throw New ArgumentException("The new password and the confirmation do not match.")
            End If

            ViewModel.SetPassword(NewPasswordBox.Password)

            ' Closes the dialog with a True result.
            DialogResult = True
        Catch ex As Exception
            ' Any exception, including one from SetPassword, is shown as a warning and leaves the
            ' dialog open for another try.
            MessageBox.Show(String.Format("The request to change your password failed:{0}{0}{1}", Environment.NewLine, ex.Message),
                            GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub ChangePasswordWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' WPF formats bound values by the window's Language, which otherwise defaults to en-US, so
        ' this applies the thread's current culture.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub
End Class
