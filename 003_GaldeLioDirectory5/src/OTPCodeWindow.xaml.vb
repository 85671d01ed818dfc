' Collects a six-digit one-time PIN from six up-down controls and checks it against the key given
' at construction with MFAHandler.VerifyOTPCode. Setting DialogResult to True reports a verified
' code; Cancel sets False.
Imports System.Windows

Public Class OTPCodeWindow
  Private _OTPKey As String
  Public Result As String

  Public Sub New(otpKey As String)
    InitializeComponent()
    ' A null key becomes an empty string, so verification always receives a string.
    _OTPKey = If(otpKey, "")
  End Sub

  Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
    UpdateResult()
    ' Only the length is checked here; the value check happens in VerifyOTPCode.
    If Result.Length < 6 Then
      MessageBox.Show("You must enter all 6 digits of your PIN code", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
      Exit Sub
    End If
    'If the user has entered the correct PIN number, exit with a true result.
    If MFAHandler.VerifyOTPCode(_OTPKey, Result) Then
      DialogResult = True
    Else
      MessageBox.Show("That is not a valid PIN code, please check the code in your Authenticator App", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End If
  End Sub

  Private Sub UpdateResult()
    ' For example, values 1, 2, 3, 4, 5 and 6 concatenate to "123456".
    Result = PinNumber1UpDown.Value.ToString() + PinNumber2UpDown.Value.ToString() + PinNumber3UpDown.Value.ToString() + PinNumber4UpDown.Value.ToString() + PinNumber5UpDown.Value.ToString() + PinNumber6UpDown.Value.ToString()
  End Sub

  Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
    DialogResult = False
  End Sub

  ''' <summary>
  ''' Re-checks after every digit change and closes the dialog as soon as a full code matches. A
  ''' wrong code stays silent here, unlike the OK button.
  ''' </summary>
  Private Sub PinNumberChanged_OnHandler(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    UpdateResult()
    If Result.Length = 6 Then
      If MFAHandler.VerifyOTPCode(_OTPKey, Result) Then
        DialogResult = True
      End If
    End If
  End Sub
End Class
