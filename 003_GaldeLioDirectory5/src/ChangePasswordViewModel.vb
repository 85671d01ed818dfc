Imports System.ComponentModel

''' <summary>
''' The contact whose password is changed and the new password, which SetPassword checks against
''' the Directory's blank-password rule.
''' </summary>
Public Class ChangePasswordViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub New(theContact As Contact)
        Me.Contact = theContact
    End Sub

    Public ReadOnly Property Contact As Contact

    Public Property AllowBlankPasswords As Boolean

    ''' <summary>The MD5 hash of the new password; empty until SetPassword.</summary>
    Public ReadOnly Property PasswordMd5 As String
        Get
            Return _PasswordMd5
        End Get
    End Property
    Private _PasswordMd5 As String = ""

    ''' <summary>The new password as entered, for the database update.</summary>
    Friend ReadOnly Property NewPassword As String

    Public Sub SetPassword(newPassword As String)
        If Not AllowBlankPasswords AndAlso String.IsNullOrWhiteSpace(newPassword) Then
            Throw New ArgumentException("The new password cannot be blank.")
        End If
        _NewPassword = If(newPassword, "")
        _PasswordMd5 = DirectoryShared.CreateMd5Hash(_NewPassword)
        NotifyPropertyChanged("PasswordMd5")
    End Sub

End Class
