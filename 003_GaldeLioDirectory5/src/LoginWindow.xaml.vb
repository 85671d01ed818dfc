Imports System.Windows

''' <summary>
''' Asks for a username and password and checks them, with the One-Time PIN where one is needed,
''' through the Directory; on success ViewModel.Contact is the user who logged in.
''' </summary>
Public Class LoginWindow

    Private _ViewModel As LoginViewModel
    Public Property ViewModel As LoginViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As LoginViewModel)
            _ViewModel = value
            DataContext = value
        End Set
    End Property

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        OkButton.IsEnabled = False
        Try
            Dim user As Contact = Await ViewModel.DirectoryDatabase.ValidateLoginWithOTPAsync(Me, ViewModel.Username, PasswordBox.Password, True, "", False, False)
            ViewModel.Contact = user
            ViewModel.PasswordMd5 = DirectoryShared.CreateMd5Hash(PasswordBox.Password)
            DialogResult = True
        Catch ex As Exception
            MessageBox.Show($"Login failed:{Environment.NewLine}{Environment.NewLine}{ex.Message}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            PasswordBox.Focus()
        Finally
            OkButton.IsEnabled = True
        End Try
    End Sub

    Private Sub LoginWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        If ViewModel IsNot Nothing AndAlso ViewModel.UsernameIsLocked Then PasswordBox.Focus() Else UsernameTextBox.Focus()
    End Sub

End Class
