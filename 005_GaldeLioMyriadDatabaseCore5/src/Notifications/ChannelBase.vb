Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Windows

Namespace Notifications

''' <summary>
''' A way of delivering notifications (a row of [NotificationChannels]). Each channel sends only
''' to the destinations written in its own form and skips the others.
''' </summary>
Public MustInherit Class ChannelBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' What one channel did with one notification: the destinations it reached, and a message for
    ''' each one it failed to reach. Sends run in parallel, so both are concurrent bags.
    ''' </summary>
    Public Class SendSimpleNotificationResult
        Public Sub New(channelType As ChannelTypeEnum)
            Me.ChannelType = channelType
        End Sub
        Public ReadOnly Property ChannelType As ChannelTypeEnum
        Public ReadOnly Property SuccessfullySent As New ConcurrentBag(Of String)
        Public ReadOnly Property FailedToSend As New ConcurrentBag(Of String)
    End Class

    Public MustOverride ReadOnly Property ChannelType As ChannelTypeEnum

    ''' <summary>
    ''' The channel's own settings, stored as JSON.
    ''' </summary>
    Public MustOverride Property SettingsBase As ChannelSettingsBase

    Private _ChannelReference As Integer
    Public Property ChannelReference As Integer
        Get
            Return _ChannelReference
        End Get
        Set(value As Integer)
            If Not _ChannelReference.Equals(value) Then
                _ChannelReference = value
                NotifyPropertyChanged("ChannelReference")
            End If
        End Set
    End Property

    Private _Description As String = ""
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If _Description Is Nothing OrElse Not _Description.Equals(value) Then
                _Description = value
                NotifyPropertyChanged("Description")
                SetEdited(True)
            End If
        End Set
    End Property

    Private _IsEnabled As Boolean
    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            If Not _IsEnabled.Equals(value) Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
                SetEdited(True)
            End If
        End Set
    End Property

    Private _IsEdited As Boolean
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Set(value As Boolean)
            If Not _IsEdited.Equals(value) Then
                _IsEdited = value
                NotifyPropertyChanged("IsEdited")
            End If
        End Set
    End Property

    Friend Sub SetEdited(value As Boolean)
        Me.IsEdited = value
    End Sub

    Protected MustOverride Function CanEditSettings(parent As FrameworkElement) As Boolean
    Protected MustOverride Sub EditSettings(parent As FrameworkElement)
    Protected MustOverride Function CanSendTestNotification(parent As FrameworkElement) As Boolean
    Protected MustOverride Sub SendTestNotificationAsync(parent As FrameworkElement)

    ''' <summary>
    ''' Sends the notification to those destinations that belong to this channel. Nothing means
    ''' nothing was tried (disabled channel or no params).
    ''' </summary>
    Public MustOverride Function SendSimpleNotificationAsync(params As NotificationParams, destinations As List(Of String)) As Task(Of SendSimpleNotificationResult)

    Public Overrides Function ToString() As String
        Return $"{ChannelType} '{Description}' ({ChannelReference})"
    End Function

End Class

''' <summary>
''' Settings of one channel; each channel type adds its own.
''' </summary>
Public MustInherit Class ChannelSettingsBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' One line describing the settings for the channel list.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public MustOverride ReadOnly Property Summary As String

End Class

End Namespace
