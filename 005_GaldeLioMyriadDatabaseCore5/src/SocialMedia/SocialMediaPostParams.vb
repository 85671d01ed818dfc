' Holds the message text and three optional destination flags, which the message window binds to
' and checks before posting. Each flag raises PropertyChanged when it changes, while the message
' setter does not. A shared limit of 254 characters drives the window's remaining-characters
' count.
Imports System.ComponentModel

Namespace SocialMedia
Public Class SocialMediaPostParams
    Implements INotifyPropertyChanged

    Public Sub New()
    End Sub

#Region "Property Changed"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Properties/Fields"

    Private _PostToFacebook As Boolean?
    Public Property PostToFacebook As Boolean?
        Get
            Return _PostToFacebook
        End Get
        Set(value As Boolean?)
            ' While the flag is unset, any assignment, including Nothing, stores the value and
            ' notifies; after that it notifies only on a real change.
            If Not _PostToFacebook.HasValue OrElse Not _PostToFacebook.Equals(value) Then
                _PostToFacebook = value
                NotifyPropertyChanged("PostToFacebook")
            End If
        End Set
    End Property

    Private _PostToTwitter As Boolean?
    Public Property PostToTwitter As Boolean?
        Get
            Return _PostToTwitter
        End Get
        Set(value As Boolean?)
            If Not _PostToTwitter.HasValue OrElse Not _PostToTwitter.Equals(value) Then
                _PostToTwitter = value
                NotifyPropertyChanged("PostToTwitter")
            End If
        End Set
    End Property

    Private _InAppNotification As Boolean?
    Public Property InAppNotification As Boolean?
        Get
            Return _InAppNotification
        End Get
        Set(value As Boolean?)
            If Not _InAppNotification.HasValue OrElse Not _InAppNotification.Equals(value) Then
                _InAppNotification = value
                NotifyPropertyChanged("InAppNotification")
            End If
        End Set
    End Property

    Private _MessageToPost As String

    Public Property MessageToPost As String
        Get
            Return _MessageToPost
        End Get
        Set(value As String)
            ' Unlike the flags, this setter raises no PropertyChanged, so listeners are not told
            ' when the text changes.
            _MessageToPost = value

        End Set
    End Property

    ''' <summary>
    ''' Shared by all instances; the window uses it for its starting count and for each
    ''' recalculation of the characters left.
    ''' </summary>
    Private Shared _MaxMessageLength As Integer = 254

    Public Shared ReadOnly Property MaxMessageLength() As Integer
        Get
            Return _MaxMessageLength
        End Get
    End Property


#End Region

End Class

End Namespace
