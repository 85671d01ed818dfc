' Enrolls or removes a time-based one-time PIN for a contact in a WPF window. On load, a missing
' key is generated, marked new and shown as a QR code of an otpauth URI for an authenticator app.
' The OK button joins six up-down digit controls into a code and verifies it against the key
' before saving the key through DirectoryDatabase. The disable button saves Nothing instead.
' OtpKey, Label and Issuer are read only in Loaded, so they must be set before the window is
' shown; the buttons use DirectoryDatabase and ContactReference.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports System.Drawing
Imports System.Drawing.Imaging
Imports QRCoder
Imports System.ComponentModel
Imports System.Threading

Partial Public Class ManageOTPWindow
    Inherits Window
    Implements INotifyPropertyChanged


#Region "Constructor"

    ''' <summary>
    ''' Create a new instance of the Window
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region


#Region "Property Changed Notification"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        ' Each property setter calls this with its own name so bindings on the window refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region


#Region "Private Properties"


    Private _DirectoryDatabase As DirectoryDatabase

    Private Sub OtpQRCodeWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Makes XAML bindings format values with the current thread's culture instead of the
        ' default en-US.
        Me.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        ' An empty or whitespace key means enrollment; a key supplied by the caller skips
        ' generation and no QR code is drawn.
        If String.IsNullOrWhiteSpace(OtpKey) Then
            IsNewKey = True
            OtpKey = MFAHandler.GenerateOTPKey()
        End If

        If IsNewKey Then
            ' Label and Issuer are percent-escaped because they may contain spaces or colons, so
            ' "Jo Smith" becomes "Jo%20Smith". OtpKey is inserted as generated.
            Dim QrCodeDataSource As String = String.Format("otpauth://totp/{0}?secret={1}&issuer={2}", System.Uri.EscapeDataString(Label), OtpKey, System.Uri.EscapeDataString(Issuer))

            ' ECC level Q lets a scanner recover the data with roughly a quarter of the code
            ' damaged.
            Using QRCodeData As QRCodeData = _QrGenerator.CreateQrCode(QrCodeDataSource, QRCodeGenerator.ECCLevel.Q)
                Using QRCode As QRCode = New QRCode(QRCodeData)
                    ' Each QR module is drawn 20 pixels square.
                    Using QrCodeImage As Bitmap = QRCode.GetGraphic(20)

                    Using QrCodeStream As IO.MemoryStream = New IO.MemoryStream()
                        QrCodeImage.Save(QrCodeStream, ImageFormat.Bmp)
                        ' The stream is rewound so BitmapImage reads the BMP from its first byte
                        ' rather than from the end left by Save.
                        QrCodeStream.Position = 0
                        Dim QrCodeBitmapImage As BitmapImage = New BitmapImage()
                        QrCodeBitmapImage.BeginInit()
                        QrCodeBitmapImage.StreamSource = QrCodeStream
                        ' OnLoad decodes all pixels during EndInit, so the image stays valid after
                        ' the stream is disposed by the enclosing Using.
                        QrCodeBitmapImage.CacheOption = BitmapCacheOption.OnLoad
                        QrCodeBitmapImage.EndInit()

                        QrCodeImageControl.Source = QrCodeBitmapImage
                    End Using
                    End Using
                End Using
            End Using

            ' The tooltip shows the exact text encoded in the QR code.
            QrCodeImageControl.ToolTip = QrCodeDataSource
        End If
    End Sub

    Public Property DirectoryDatabase As DirectoryDatabase
        Get
            Return _DirectoryDatabase
        End Get
        Set(value As DirectoryDatabase)
            ' The Nothing check comes first so Equals is never called on a null field; otherwise
            ' only a changed value is stored and announced.
            If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
                _DirectoryDatabase = value
                NotifyPropertyChanged("DirectoryDatabase")
            End If
        End Set
    End Property


    Private _ContactReference As Integer
    Public Property ContactReference As Integer
        Get
            Return _ContactReference
        End Get
        Set(value As Integer)
            If Not _ContactReference.Equals(value) Then
                _ContactReference = value
                NotifyPropertyChanged("ContactReference")
            End If
        End Set
    End Property


    Private _OtpKey As String = ""
    Public Property OtpKey As String
        Get
            Return _OtpKey
        End Get
        Set(value As String)
            ' Same pattern as DirectoryDatabase: a Nothing field always accepts the new value.
            If _OtpKey Is Nothing OrElse Not _OtpKey.Equals(value) Then
                _OtpKey = value
                NotifyPropertyChanged("OtpKey")
            End If
        End Set
    End Property


    Private _Label As String = ""
    Public Property Label As String
        Get
            Return _Label
        End Get
        Set(value As String)
            If _Label Is Nothing OrElse Not _Label.Equals(value) Then
                _Label = value
                NotifyPropertyChanged("Label")
            End If
        End Set
    End Property


    Private _Issuer As String = ""
    Public Property Issuer As String
        Get
            Return _Issuer
        End Get
        Set(value As String)
            If _Issuer Is Nothing OrElse Not _Issuer.Equals(value) Then
                _Issuer = value
                NotifyPropertyChanged("Issuer")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the key was generated on load and not yet saved; it decides whether disabling asks
    ''' for confirmation and is cleared after a successful save.
    ''' </summary>
    Private _IsNewKey As Boolean
    Public Property IsNewKey As Boolean
        Get
            Return _IsNewKey
        End Get
        Set(value As Boolean)
            If Not _IsNewKey.Equals(value) Then
                _IsNewKey = value
                NotifyPropertyChanged("IsNewKey")
            End If
        End Set
    End Property



    ''' <summary>
    ''' One generator instance is created per window and used for the single QR code.
    ''' </summary>
    Private ReadOnly _QrGenerator As QRCodeGenerator = New QRCodeGenerator()
    Private _Result As String


#End Region

    Private Sub UpdateResult()
        ' Appends each control's Value text in order 1 to 6, so digits 1,2,3,4,5,6 give "123456";
        ' OkButton_Click checks its length.
        _Result = PinNumber1UpDown.Value.ToString() & PinNumber2UpDown.Value.ToString() & PinNumber3UpDown.Value.ToString() & PinNumber4UpDown.Value.ToString() & PinNumber5UpDown.Value.ToString() & PinNumber6UpDown.Value.ToString()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Closes without saving anything.
        Me.Close()
    End Sub

    Private Sub PinNumberChanged_OnHandler(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    End Sub

    Private Sub ManageOTPWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    End Sub

    Private Async Sub DisablePinButton_Click(sender As Object, e As RoutedEventArgs) Handles DisablePinButton.Click
        ' Confirmation is asked only for a key already stored; for a newly generated key the
        ' removal proceeds directly. The dialog's default answer is No.
        If Not Me.IsNewKey Then
            If MessageBox.Show($"Are you sure you want to remove your One-Time PIN information and no longer require a PIN to login?{vbCrLf}{vbCrLf}Note: Your system settings may require you to re-setup your One-Time PIN the next time you login.{vbCrLf}{vbCrLf}You will need to manually remove the {Me.DirectoryDatabase.GetOTPIssuer()} account from your Authenticator App, and will need to add it back in later on if you want to reenable OTP", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                Return
            End If
        End If

        Try
            ' Passing Nothing as the key clears the stored OTP. The window closes only when the
            ' call returns True; False leaves it open with no message.
            If Await Me.DirectoryDatabase.ChangeUserOTPKeyAsync(Me.ContactReference, Nothing) Then
                MessageBox.Show("Your One-Time PIN information has been removed", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
                Me.Close()
            End If

        Catch ex As Exception
            ' Failures are reported and the window stays open so the user can retry.
            ___BRDebug.ReportError("removing your One-Time PIN information", ex, False)

        End Try

    End Sub

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        UpdateResult()
        ' Rejects a result shorter than six characters before any verification.
        If _Result.Length < 6 Then
            MessageBox.Show("You must enter all 6 digits of your PIN code", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' The key is saved only after a code generated from it is verified, proving the
        ' authenticator app holds the same secret.
        If MFAHandler.VerifyOTPCode(_OtpKey, _Result) Then
            Try
                If Await Me.DirectoryDatabase.ChangeUserOTPKeyAsync(Me.ContactReference, Me.OtpKey) Then
                    ' The key is now stored, so a later disable will ask for confirmation.
                    Me.IsNewKey = False
                    MessageBox.Show("Your One-Time PIN information has been successfully saved, and you will need your the next time you Login", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
                    Me.Close()
                End If

            Catch ex As Exception
                ___BRDebug.ReportError("verifying and saving your One-Time PIN information", ex, False)

            End Try

        Else
            ' A wrong code leaves the window open with the same key, so the user can try the next
            ' code.
            MessageBox.Show("That is not a valid PIN code, please check the code in your Authenticator App", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)

        End If
    End Sub
End Class
