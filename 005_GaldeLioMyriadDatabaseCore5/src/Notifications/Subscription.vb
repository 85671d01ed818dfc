' Describes who receives which notification: a Subscription links a notification type to a channel
' reference and a list of recipients, with optional SubscriptionSettings. Both classes raise
' PropertyChanged for binding. A type change also announces every property derived from it.
' Recipients and AllRecipientsString mirror each other: setting either rebuilds the other and
' raises change events for both.
Imports System.ComponentModel
Imports HtmlAgilityPack
Imports LinqToTwitter
Imports MimeKit
Namespace Notifications
Public Class SubscriptionSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend lets derived settings classes and code in this assembly raise the event.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public ReadOnly Property Summary As String

End Class
Public Class Subscription
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property SubscriptionReference As Integer
        Get
            Return _SubscriptionReference
        End Get
        Set(value As Integer)
            If Not _SubscriptionReference.Equals(value) Then
                _SubscriptionReference = value
                NotifyPropertyChanged("SubscriptionReference")
            End If
        End Set
    End Property
    Private _SubscriptionReference As Integer


    Public Property NotificationReference As String
        Get
            Return _NotificationReference
        End Get
        Set(value As String)
            ' When the field is null, any assignment raises the event, even assigning Nothing
            ' again.
            If _NotificationReference Is Nothing OrElse Not _NotificationReference.Equals(value) Then
                _NotificationReference = value
                NotifyPropertyChanged("NotificationReference")
            End If
        End Set
    End Property
    Private _NotificationReference As String


    Public Property ChannelReference As Integer?
        Get
            Return _ChannelReference
        End Get
        Set(value As Integer?)
            ' While no channel is set, every assignment notifies, including assigning Nothing
            ' again.
            If Not _ChannelReference.HasValue OrElse Not _ChannelReference.Equals(value) Then
                _ChannelReference = value
                NotifyPropertyChanged("ChannelReference")
            End If
        End Set
    End Property
    Private _ChannelReference As Integer?


    Public Property NotificationType As NotificationTypeEnum
        Get
            Return _NotificationType
        End Get
        Set(value As NotificationTypeEnum)
            ' The derived description, group and class properties have no setters, so they are
            ' announced here for bound views to refresh.
            If Not _NotificationType.Equals(value) Then
                _NotificationType = value
                NotifyPropertyChanged("NotificationType")
                NotifyPropertyChanged("NotificationTypeDescription")
                NotifyPropertyChanged("NotificationClass")
                NotifyPropertyChanged("NotificationTypeGroup")
                NotifyPropertyChanged("NotificationTypeGroupDescription")
            End If
        End Set
    End Property
    Private _NotificationType As NotificationTypeEnum

    Public ReadOnly Property NotificationTypeDescription As String
        Get
            Return EnumDescription(NotificationType)
        End Get
    End Property


    Public ReadOnly Property NotificationTypeGroup As NotificationTypeEnum
        Get
            ' Rounds the type down to a multiple of 1000; e.g. 100123 gives 100123 - 123 = 100000.
            Return NotificationType - (NotificationType Mod 1000)
        End Get
    End Property

    Public ReadOnly Property NotificationTypeGroupDescription As String
        Get
            Return EnumDescription(NotificationTypeGroup)
        End Get
    End Property


    Public ReadOnly Property NotificationClass As NotificationClassEnum
        Get
            Return GetNotificationClassForType(NotificationType)
        End Get
    End Property

    ''' <summary>
    ''' Values outside every range match no Case, so the function ends without Return and yields the
    ''' default NotificationClassEnum value, e.g. for 20000.
    ''' </summary>
    Public Shared Function GetNotificationClassForType(notificationType As NotificationTypeEnum) As NotificationClassEnum
        Select Case notificationType
            Case 100000 To 199999
                Return NotificationClassEnum.Station
            Case 50000 To 99999
                Return NotificationClassEnum.Database
            Case 10000 To 19999
                Return NotificationClassEnum.MachineLocal
            Case 200000 To 200999
                Return NotificationClassEnum.AutoImporter
        End Select
    End Function

    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            If Not _IsEnabled.Equals(value) Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property
    ''' <summary>
    ''' New subscriptions start enabled.
    ''' </summary>
    Private _IsEnabled As Boolean = True


    Public Property Recipients As List(Of String)
        Get
            If _Recipients Is Nothing Then _Recipients = New List(Of String)
            Return _Recipients
        End Get
        Set(value As List(Of String))
            ' List.Equals compares references, so a new list with the same items still notifies,
            ' while mutating the current list leaves AllRecipientsString stale.
            If _Recipients Is Nothing OrElse Not _Recipients.Equals(value) Then
                _Recipients = value
                If _Recipients Is Nothing Then
                    _AllRecipientsString = ""
                Else
                    ' Keeps the comma-separated mirror in step, e.g. {"a","b"} gives "a,b".
                    _AllRecipientsString = String.Join(",", _Recipients)
                End If
                NotifyPropertyChanged("Recipients")
                NotifyPropertyChanged("AllRecipientsString")
            End If
        End Set
    End Property
    Private _Recipients As New List(Of String)


    Public Property AllRecipientsString As String
        Get
            Return _AllRecipientsString
        End Get
        Set(value As String)
            If _AllRecipientsString Is Nothing OrElse Not _AllRecipientsString.Equals(value) Then
                _AllRecipientsString = value
                ' Going through the getter guarantees a list exists before Clear, which empties
                ' the existing instance, including any list a caller assigned earlier.
                Recipients.Clear()
                If Not String.IsNullOrWhiteSpace(_AllRecipientsString) Then
                    Try
                        ' Split does not trim or drop entries, so "a, b" yields "a" and " b", and
                        ' "a,,b" yields an empty entry.
                        _Recipients.AddRange(_AllRecipientsString.Split(","))
                    Catch ex As Exception

                    End Try
                End If
                ' Both names are raised because each property was changed.
                NotifyPropertyChanged("AllRecipientsString")
                NotifyPropertyChanged("Recipients")
            End If
        End Set
    End Property
    Private _AllRecipientsString As String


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
    Private _IsEdited As Boolean
    Friend Sub SetEdited(value As Boolean)
        Me.IsEdited = value
    End Sub


    Public Property SettingsBase As SubscriptionSettings
        Get
            Return _SettingsBase
        End Get
        Set(value As SubscriptionSettings)
            ' Unlike the other setters, this one raises no change notification.
            _SettingsBase = value
        End Set
    End Property
    Private _SettingsBase As SubscriptionSettings

End Class

End Namespace
