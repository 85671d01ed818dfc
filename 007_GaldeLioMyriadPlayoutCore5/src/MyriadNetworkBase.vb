Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5

''' <summary>Contains information, method definitions and events related to both type Playback and Punchout split groups and advert breaks. It also has some enumerations which are used by classes that inherit the MyriadNetworkBase.</summary>
Public MustInherit Class MyriadNetworkBase
    Inherits MyriadNetConnectionBase

    ''' <summary>Triggers when information about the layout of the groups is available.</summary>
    Public Event SplitGroupRangesInformation(ByVal sender As MyriadNetworkBase, ByVal e As SplitGroupRangeInfoEventArgs)
    ''' <summary>Contains the layout information for each range of groups. Each layout is the title of each range of groups and its index.</summary>
    Public Class SplitGroupRangeInfoEventArgs
        Inherits EventArgs
        ''' <summary>A type that contains each group's layout information.</summary>
        Public Class GroupRangeInfo
            ''' <summary>The index of the range of groups that fits within the entire group layout.</summary>
            Public RangeIndex As Integer
            ''' <summary>Name of the group range.</summary>
            Public RangeTitle As String = ""
        End Class
        ''' <summary>A list of every range's layout information.</summary>
        Public GroupRangeInfos As List(Of SplitGroupRangeInfoEventArgs.GroupRangeInfo)
    End Class
    ''' <summary>Triggers when detailed information about any of the available groups is available.</summary>
    Public Event SplitGroupsInformation(ByVal sender As MyriadNetworkBase, ByVal e As SplitGroupInfoEventArgs)
    ''' <summary>Contains a list of the available groups that were requested.</summary>
    Public Class SplitGroupInfoEventArgs
        Inherits EventArgs
        ''' <summary>A list of available groups.</summary>
        Public GroupInfos As List(Of SplitGroup)
        ''' <summary>Whether or not GroupInfos contains all available groups or just a range of the available groups.</summary>
        Public AllGroupsIncluded As Boolean = False
    End Class

    ''' <summary>Triggers when a change has occurred within a split-group. Changes include <c>Played</c>, <c>Dumped</c>, <c>Failed</c>, <c>PlayEnding</c>, or <c>Completed</c>.</summary>
    Public Event SplitGroupNotification(ByVal sender As MyriadNetworkBase, ByVal e As SplitGroupNotificationEventArgs)
    ''' <summary>Contains the notification's type and the group related to it.</summary>
    Public Class SplitGroupNotificationEventArgs
        Inherits EventArgs
        ''' <summary>The type of notification related to the group.</summary>
        Public NotificationType As NotificationTypeEnum
        ''' <summary>The affected group.</summary>
        Public GroupId As Integer
        ''' <summary>
        ''' Hiding the parameterless constructor means outside code must always supply both the
        ''' notification type and the group id.
        ''' </summary>
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Both values are stored as given; the group id is not checked against any known
        ''' group.
        ''' </summary>
        Public Sub New(notificationType As NotificationTypeEnum, groupId As Integer)
            Me.NotificationType = notificationType
            Me.GroupId = groupId
        End Sub
    End Class

    ''' <summary>Triggers when a list of advert breaks are made available.</summary>
    Public Event AdvertBreaksInformation(ByVal sender As MyriadNetworkBase, ByVal e As AdvertBreakInfoEventArgs)
    ''' <summary>Contans information about a list of advert breaks.</summary>
    Public Class AdvertBreakInfoEventArgs
        Inherits EventArgs
        ''' <summary>The information related to the advert breaks requested.</summary>
        Public BreakInfos As List(Of SplitBreak)
    End Class

    ''' <summary>Triggeres when a change has occurred within an advert break. Changes include <c>Played</c>, <c>Dumped</c>, <c>Failed</c>, <c>PlayEnding</c>, or <c>Completed</c>.</summary>
    Public Event AdvertBreakNotification(ByVal sender As MyriadNetworkBase, ByVal e As AdvertBreakNotificationEventArgs)
    ''' <summary>Contains the notification's type and the break related to it.</summary>
    Public Class AdvertBreakNotificationEventArgs
        Inherits EventArgs
        ''' <summary>The type of notification.</summary>
        Public NotificationType As NotificationTypeEnum
        ''' <summary>Identifying value associated with the advert break.</summary>
        Public BreakDateUtc As Date
        ''' <summary>
        ''' Hiding the parameterless constructor means outside code must always supply both the
        ''' notification type and the break date.
        ''' </summary>
        Private Sub New()
        End Sub
        ''' <summary>
        ''' The date is the break's identifier and is stored as given; nothing here converts it
        ''' to UTC or checks its Kind.
        ''' </summary>
        Public Sub New(notificationType As NotificationTypeEnum, breakDateUtc As Date)
            Me.NotificationType = notificationType
            Me.BreakDateUtc = breakDateUtc
        End Sub
    End Class

    ''' <summary>Defines the types of notifications.</summary>
    Public Enum NotificationTypeEnum
        ''' <summary>Specifies that the item has been played.</summary>
        Played
        ''' <summary>Specifies that the item has been dumped.</summary>
        Dumped
        ''' <summary>Specifies that the item has failed.</summary>
        Failed
        ''' <summary>Specifies that the item is ending.</summary>
        PlayEnding
        ''' <summary>Specifies that the item has finished.</summary>
        Completed
    End Enum

    ''' <summary>
    ''' Handlers get a plain EventArgs, so they learn only that the advert log was edited, not
    ''' what changed.
    ''' </summary>
    Public Event AdvertLogEdited(ByVal sender As MyriadNetworkBase, ByVal e As EventArgs)

    ''' <summary>
    ''' The lengths are not returned by this call; what the Boolean result means is left to each
    ''' subclass.
    ''' </summary>
    Public MustOverride Function RequestSplitGroupLengths(ByVal groups As List(Of Integer)) As Boolean

    Public MustOverride Function PlaySplitGroup(ByVal groupId As Integer) As Boolean

    Public MustOverride Function CueSplitGroup(ByVal groupId As Integer) As Boolean

    Public MustOverride Function DumpSplitGroup(ByVal groupId As Integer) As Boolean

    ''' <summary>
    ''' Breaks are identified by their date, the same value carried in BreakDateUtc and taken by
    ''' the play, cue and dump calls.
    ''' </summary>
    Public MustOverride Function RequestBreakLengths(ByVal breaks As List(Of Date)) As Boolean

    Public MustOverride Function PlayAdvertBreak(ByVal breakDateUtc As Date) As Boolean

    Public MustOverride Function CueAdvertBreak(ByVal breakDateUtc As Date) As Boolean

    Public MustOverride Function DumpAdvertBreak(ByVal breakDateUtc As Date) As Boolean

    Public Sub New(ByVal stationId As Integer)
        MyBase.New(stationId)
    End Sub

    ''' <summary>
    ''' Visual Basic lets RaiseEvent run only in the declaring class, so subclasses raise these
    ''' events through these protected methods. With no handlers attached, nothing happens.
    ''' Handlers run synchronously on the caller's thread, and an exception thrown by a handler
    ''' reaches the caller.
    ''' </summary>
    Protected Sub TriggerSplitGroupRangesInformationEvent(ByVal e As SplitGroupRangeInfoEventArgs)
        RaiseEvent SplitGroupRangesInformation(Me, e)
    End Sub

    Protected Sub TriggerSplitGroupsInformationEvent(ByVal e As SplitGroupInfoEventArgs)
        RaiseEvent SplitGroupsInformation(Me, e)
    End Sub

    Protected Sub TriggerSplitGroupNotificationEvent(ByVal e As SplitGroupNotificationEventArgs)
        RaiseEvent SplitGroupNotification(Me, e)
    End Sub

    Protected Sub TriggerAdvertBreaksInformationEvent(ByVal e As AdvertBreakInfoEventArgs)
        RaiseEvent AdvertBreaksInformation(Me, e)
    End Sub

    Protected Sub TriggerAdvertBreakNotificationEvent(ByVal e As AdvertBreakNotificationEventArgs)
        RaiseEvent AdvertBreakNotification(Me, e)
    End Sub

    ''' <summary>
    ''' Pass EventArgs.Empty when there is nothing to report.
    ''' </summary>
    Protected Sub TriggerAdvertLogEdited(ByVal e As EventArgs)
        RaiseEvent AdvertLogEdited(Me, e)
    End Sub

End Class
