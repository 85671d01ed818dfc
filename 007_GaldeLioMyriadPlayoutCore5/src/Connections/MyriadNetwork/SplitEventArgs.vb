Imports GaldeLio.MyriadCore5.Splits

Namespace Connections.MyriadNetwork

    ''' <summary>
    ''' The lengths of split groups, as the split manager answers RequestSplitGroupLengthsAsync
    ''' </summary>
    Public Class SplitGroupInfoEventArgs
        Inherits EventArgs
        Public Property GroupInfos As List(Of SplitGroup)
    End Class

    ''' <summary>
    ''' The shortest and longest lengths of split breaks, as the split manager answers
    ''' RequestSplitBreakLengthsAsync
    ''' </summary>
    Public Class SplitBreakInfoEventArgs
        Inherits EventArgs
        Public Property BreakInfos As List(Of SplitBreak)
    End Class

    ''' <summary>
    ''' Something happened to a split group on the split players
    ''' </summary>
    Public Class SplitGroupNotificationEventArgs
        Inherits EventArgs
        Public Property NotificationType As ISplitManager.NotificationTypeEnum
        Public Property GroupId As Integer
        Public Property Reference As Integer

        Public Sub New()
        End Sub

        Public Sub New(notificationType As ISplitManager.NotificationTypeEnum, groupId As Integer, reference As Integer)
            Me.NotificationType = notificationType
            Me.GroupId = groupId
            Me.Reference = reference
        End Sub
    End Class

    ''' <summary>
    ''' Something happened to a split break on the split players
    ''' </summary>
    Public Class SplitBreakNotificationEventArgs
        Inherits EventArgs
        Public Property NotificationType As ISplitManager.NotificationTypeEnum
        Public Property BreakDateUtc As Date

        Public Sub New()
        End Sub

        Public Sub New(notificationType As ISplitManager.NotificationTypeEnum, breakDateUtc As Date)
            Me.NotificationType = notificationType
            Me.BreakDateUtc = breakDateUtc
        End Sub
    End Class

End Namespace
