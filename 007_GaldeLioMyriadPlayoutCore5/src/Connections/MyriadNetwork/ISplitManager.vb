' Declares the contract for a connection that controls split playback for a station, addressing
' split groups by integer id and split breaks by date. Each play, cue, dump or length request
' returns only a Boolean task, so any lengths or progress have to come back through the
' information and notification events. A controller is described by a ControllerInformation
' holding the remote connection id and a SplitsRegisterInformation with the station id, server
' information and status. Every event delegate passes the ISplitManager itself as sender, so one
' handler can serve several managers and still tell them apart.
Imports GaldeLio.MyriadCore5.Connections

Namespace Connections.MyriadNetwork
    Public Interface ISplitManager
        Inherits IMyriadConnection

        Event StatusChanged As StatusChangedEventHandler
        ReadOnly Property ExternalReference As String

        ReadOnly Property SplitManagerStatus As SplitStatus

        ''' <summary>True while the split manager is connected to its split players.</summary>
        ReadOnly Property IsConnected As Boolean

        ''' <summary>
        ''' Describes one registered split station: its id, its server information and its last
        ''' known split status.
        ''' </summary>
        Class SplitsRegisterInformation
            Public Property StationId As Integer
            Public Property ServerInformation As String
            Public Property CurrentStatus As SplitStatus
            ''' <summary>
            ''' Joins the id and the server text with one space, so StationId 3 with
            ''' ServerInformation "srv" gives "3 srv"; CurrentStatus is left out.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return $"{StationId} {ServerInformation}"
            End Function
        End Class

        Class ControllerInformation

            Public Property RemoteConnectionId As String
            Public Property Info As SplitsRegisterInformation

            ''' <summary>
            ''' Leaves RemoteConnectionId and Info as Nothing until they are assigned.
            ''' </summary>
            Public Sub New()


            End Sub
            Public Sub New(connectionId As String, info As SplitsRegisterInformation)
                Me.RemoteConnectionId = connectionId
                Me.Info = info
            End Sub
        End Class

        Property SplitController As ControllerInformation

        ''' <summary>
        ''' The Boolean result carries no lengths, so the group lengths have to arrive through
        ''' SplitGroupsInformation.
        ''' </summary>
        Function RequestSplitGroupLengthsAsync(groups As List(Of Integer)) As Task(Of Boolean)

        Event SplitGroupsInformation As SplitGroupsInformationEventHandler

        Event SplitGroupNotification As SplitGroupNotificationEventHandler

        Function PlaySplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)

        Function CueSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)

        Function DumpSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)

        Function DumpAllSplitGroupsAsync() As Task(Of Boolean)

        Function RequestSplitBreakLengthsAsync(breakDates As List(Of Date)) As Task(Of Boolean)

        Event SplitBreaksInformation As SplitBreaksInformationEventHandler

        Event SplitBreakNotification As SplitBreakNotificationEventHandler

        ''' <summary>
        ''' Callers cannot raise an interface event in VB, so this method is how outside code asks
        ''' an implementation to deliver a SplitBreakNotification.
        ''' </summary>
        Sub TriggerSplitBreakNotificationEvent(e As SplitBreakNotificationEventArgs)

        Event SplitBreakLogEdited As SplitBreakLogEditedEventHandler

        ''' <summary>
        ''' A break is named by its UTC date and time, while the integer reference travels with the
        ''' request.
        ''' </summary>
        Function PlaySplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Function CueSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Function DumpSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Function DumpAllSplitBreaksAsync() As Task(Of Boolean)


        ''' <summary>
        ''' No values are assigned, so they count up from Opened = 0 to LogChanged = 7; reordering
        ''' them changes any stored or transmitted number.
        ''' </summary>
        Enum NotificationTypeEnum
            Opened
            Playing
            Played
            Dumped
            Failed
            PlayEnding
            Completed
            LogChanged
        End Enum


        Delegate Sub StatusChangedEventHandler(sender As ISplitManager, status As SplitStatus)
        Delegate Sub SplitBreakLogEditedEventHandler(sender As ISplitManager, e As EventArgs)
        Delegate Sub SplitBreakNotificationEventHandler(sender As ISplitManager, e As SplitBreakNotificationEventArgs)
        Delegate Sub SplitBreaksInformationEventHandler(sender As ISplitManager, e As SplitBreakInfoEventArgs)
        Delegate Sub SplitGroupNotificationEventHandler(sender As ISplitManager, e As SplitGroupNotificationEventArgs)
        Delegate Sub SplitGroupsInformationEventHandler(sender As ISplitManager, e As SplitGroupInfoEventArgs)
    End Interface
End Namespace
