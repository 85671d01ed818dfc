' Holds the state a login form binds to: the directory database, the contact, the user name, a
' password hash string, flags for locking the user name and for changing the password after login,
' and a nested LoginParams object carrying product info. One command copies the directory's
' product id and license name to the clipboard. Most setters compare with the old value and raise
' PropertyChanged only on a real change. DirectoryDatabase and Contact are plain stores that raise
' no notification, so bindings are not told when they are replaced. No checking of the credentials
' happens in this class.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports Prism.Commands

Public Class LoginViewModel
    Implements INotifyPropertyChanged

    'Thanks to MVVM Light Toolkit for this notation
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property CopyLicenseInfoCommand As New DelegateCommand(AddressOf CopyLicenseInfo)

    Friend Sub CopyLicenseInfo()
        ' Any exception is swallowed, for example when DirectoryDatabase has not been set yet or
        ' the clipboard cannot be opened, so the command never surfaces an error.
        Try
            Dim pi = Me.DirectoryDatabase.ProductInfo
            ' The text is two lines, "PSQUID: <id>" and "License Name: <name>", each ending in a
            ' newline.
            Clipboard.SetText($"PSQUID: {pi.PSquid}{Environment.NewLine}License Name: {pi.LicenseName}{Environment.NewLine}")
        Catch ex As Exception

        End Try
    End Sub

    Private _Directory As DirectoryDatabase
    Public Property DirectoryDatabase() As DirectoryDatabase
        Get
            Return _Directory
        End Get
        Set(ByVal value As DirectoryDatabase)
            _Directory = value
        End Set
    End Property

    Private _Contact As Contact
    Public Property Contact() As Contact
        Get
            Return _Contact
        End Get
        Set(ByVal value As Contact)
            _Contact = value
        End Set
    End Property
    ''' <summary>
    ''' This flag starts True, while ChangePasswordAfterLogin starts False.
    ''' </summary>
    Private _ChangePasswordAfterLoginIsEnabled As Boolean = True
    Public Property ChangePasswordAfterLoginIsEnabled As Boolean
        Get
            Return _ChangePasswordAfterLoginIsEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not _ChangePasswordAfterLoginIsEnabled.Equals(value) Then
                _ChangePasswordAfterLoginIsEnabled = value
                NotifyPropertyChanged("ChangePasswordAfterLoginIsEnabled")
            End If
        End Set
    End Property
    Private _Params As LoginParams
    Public Property Params() As LoginParams
        Get
            Return _Params
        End Get
        Set(ByVal value As LoginParams)
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = value
                NotifyPropertyChanged("Params")
            End If
        End Set
    End Property

    Private _ChangePasswordAfterLogin As Boolean
    Public Property ChangePasswordAfterLogin() As Boolean
        Get
            Return _ChangePasswordAfterLogin
        End Get
        Set(ByVal value As Boolean)
            If Not value = _ChangePasswordAfterLogin Then
                _ChangePasswordAfterLogin = value
                NotifyPropertyChanged("ChangePasswordAfterLogin")
            End If
        End Set
    End Property

    Private _Username As String = ""
    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            ' VB's = operator treats Nothing and "" as equal strings, so setting Nothing while the
            ' name is empty raises no notification.
            If Not value = _Username Then
                _Username = value
                NotifyPropertyChanged("Username")
            End If
        End Set
    End Property

    Private _PasswordMd5 As String = ""
    Public Property PasswordMd5() As String
        Get
            Return _PasswordMd5
        End Get
        Set(ByVal value As String)
            ' Unlike Username, this setter uses String.Equals, so switching between "" and Nothing
            ' counts as a change and notifies.
            If _PasswordMd5 Is Nothing OrElse Not _PasswordMd5.Equals(value) Then
                _PasswordMd5 = value
                NotifyPropertyChanged("PasswordMd5")
            End If
        End Set
    End Property

    Private _LockUsername As Boolean
    Public Property LockUsername() As Boolean
        Get
            Return Me._LockUsername
        End Get
        Set(ByVal value As Boolean)
            ' LockUsername and UsernameIsLocked are separate flags, and nothing in this class
            ' keeps them in step.
            If Not Me._LockUsername.Equals(value) Then
                Me._LockUsername = value
                Me.NotifyPropertyChanged("LockUsername")
            End If
        End Set
    End Property

    Private _UsernameIsLocked As Boolean
    Public Property UsernameIsLocked() As Boolean
        Get
            Return _UsernameIsLocked
        End Get
        Set(ByVal value As Boolean)
            If Not _UsernameIsLocked.Equals(value) Then
                _UsernameIsLocked = value
                NotifyPropertyChanged("UsernameIsLocked")
            End If
        End Set
    End Property

    ''' <summary>
    ''' LoginParams does not override Equals, so the Params setter compares by reference and any new
    ''' instance notifies.
    ''' </summary>
    Public Class LoginParams
        Public Property ProductInfo() As ProductInfo
            Get
                Return _ProductInfo
            End Get
            Set(value As ProductInfo)
                _ProductInfo = value
            End Set
        End Property

        Private _ProductInfo As ProductInfo

    End Class

End Class
