Imports System.Windows
Imports GaldeLio.Common5.Email

Namespace Notifications
''' <summary>
''' Edits an e-mail server's details in place. The password box cannot be bound, so its text goes
''' in and out through SetPassword and GetPassword.
''' </summary>
Public Class EmailServerDetailsView

    Public Shared ReadOnly EmailServerProperty As DependencyProperty = DependencyProperty.Register("EmailServer", GetType(EmailServerDetails), GetType(EmailServerDetailsView), New PropertyMetadata(Nothing))

    Public Property EmailServer As EmailServerDetails
        Get
            Return DirectCast(GetValue(EmailServerProperty), EmailServerDetails)
        End Get
        Set(value As EmailServerDetails)
            SetValue(EmailServerProperty, value)
        End Set
    End Property

    Public Sub SetPassword(password As String)
        ServerPasswordBox.Password = password
    End Sub

    Public Function GetPassword() As String
        Return ServerPasswordBox.Password
    End Function

End Class
End Namespace
