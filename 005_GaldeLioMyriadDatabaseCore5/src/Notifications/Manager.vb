Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses

Namespace Notifications

''' <summary>
''' Sends notifications for a database: it builds the text of each notification type, finds the
''' enabled subscriptions for the type and reference, and hands their recipients to every enabled
''' channel. Channels and subscriptions are cached and read again after CACHE_LIFETIME.
''' </summary>
Public Class Manager

    Private Shared ReadOnly CACHE_LIFETIME As TimeSpan = TimeSpan.FromMinutes(5)

    Private ReadOnly _CacheLock As New Object
    Private _Channels As New List(Of ChannelBase)
    Private _Subscriptions As New List(Of Subscription)
    Private _CacheReadUtc As Date = Date.MinValue
    Private _IsShutdown As Boolean

    Public Sub New(database As MyriadDatabase)
        Storage = New Storage(database)
    End Sub

    Public ReadOnly Property Storage As Storage

#Region "Texts"

    ''' <summary>
    ''' The texts of the types whose callers pass known parameters; {n} is the n-th parameter.
    ''' AutoImporter texts carry the &lt;AUTOIMPORT_...&gt; tags the importer fills in itself.
    ''' </summary>
    Private Shared Function GetTemplate(notificationType As NotificationTypeEnum, description As String) As String
        Select Case notificationType
            Case NotificationTypeEnum.LogEditingAdvertDeleted
                ' station, user, time, advert title, how it was deleted
                Return "{0}: the advert '{3}' at {2} was deleted ({4}) by {1}"
            Case NotificationTypeEnum.LogPlaybackLogEndReached
                ' station
                Return "{0}: automation stopped, the end of the log was reached"
            Case NotificationTypeEnum.LogAutoFilled
                ' station, hour, number of items
                Return "{0}: {2} autofill items were added to the hour starting {1}"
        End Select
        Select Case notificationType - (notificationType Mod 1000)
            Case NotificationTypeEnum.SchedulingBase
                ' station, user, first hour, last hour
                Return "{0}: " & description & " by {1} ({2} to {3})"
            Case NotificationTypeEnum.AutoImporterBase
                Return description & ": '<AUTOIMPORT_FILENAME>' (Media ID <AUTOIMPORT_MEDIAID>) in '<AUTOIMPORT_GROUPNAME>' on <AUTOIMPORT_COMPUTERNAME> at <AUTOIMPORT_DATETIME>.<br/><AUTOIMPORT_NOTES>"
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The title, text and fallback of a notification type with the parameters filled in. Types
    ''' without a text of their own list the parameters after the type's description.
    ''' </summary>
    Public Shared Function GetNotificationParams(notificationType As NotificationTypeEnum, ParamArray parameters() As String) As NotificationParams
        If parameters Is Nothing Then parameters = {}
        Dim description = EnumFunctions.EnumDescription(notificationType)
        If String.IsNullOrWhiteSpace(description) Then description = notificationType.ToString
        Dim template = GetTemplate(notificationType, description)
        If template Is Nothing Then
            template = description & If(parameters.Length > 0, ": " & String.Join(", ", Enumerable.Range(0, parameters.Length).Select(Function(i) $"{{{i}}}")), "")
        End If
        Dim result As New NotificationParams With {
            .Title = $"Myriad - {description}",
            .LongText = template,
            .FallbackInformation = description
        }
        result.ProcessParameters(parameters)
        Return result
    End Function

#End Region

#Region "Cache"

    ''' <summary>
    ''' Reads the enabled channels and all subscriptions when forced, or when the cache is older
    ''' than CACHE_LIFETIME. A failed read keeps the previous cache.
    ''' </summary>
    Public Async Function CheckUpdateNotificationCacheFromDbAsync(forceUpdate As Boolean, silentMode As Boolean) As Task
        If _IsShutdown Then Return
        If Not forceUpdate AndAlso Date.UtcNow - _CacheReadUtc < CACHE_LIFETIME Then Return

        Dim channels = Await Storage.ReadChannelsAsync(True, silentMode)
        Dim subscriptions = Await Storage.ReadAllSubscriptionsAsync()
        SyncLock _CacheLock
            If channels IsNot Nothing Then _Channels = channels
            If subscriptions?.Result IsNot Nothing Then _Subscriptions = subscriptions.Result
            _CacheReadUtc = Date.UtcNow
        End SyncLock
    End Function

    ''' <summary>
    ''' Stops all later sends and drops the cache.
    ''' </summary>
    Public Sub Shutdown()
        SyncLock _CacheLock
            _IsShutdown = True
            _Channels = New List(Of ChannelBase)
            _Subscriptions = New List(Of Subscription)
        End SyncLock
    End Sub

#End Region

#Region "Sending"

    ''' <summary>
    ''' Sends to the recipients of every enabled subscription of the type whose reference is empty
    ''' (any) or equals notificationReference. A subscription tied to a channel goes through that
    ''' channel only. The result holds one entry per channel that tried to send.
    ''' </summary>
    Public Async Function SendNotificationAsync(notificationType As NotificationTypeEnum, notificationReference As String, params As NotificationParams) As Task(Of ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult)))
        EnterMethod2(DebugMode.Normal, $"notificationType:{notificationType}, notificationReference:{notificationReference}")
        If params Is Nothing OrElse params.IsMissingText Then
            ExitMethod2(DebugMode.Normal, "no text")
            Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult)) With {.FailMessage = "The notification has no text"}
        End If
        Try
            Await CheckUpdateNotificationCacheFromDbAsync(False, True)
            Dim channels As List(Of ChannelBase)
            Dim subscriptions As List(Of Subscription)
            SyncLock _CacheLock
                channels = _Channels.Where(Function(c) c.IsEnabled).ToList
                subscriptions = _Subscriptions.Where(Function(s) s.IsEnabled AndAlso s.NotificationType = notificationType AndAlso
                                                         (String.IsNullOrWhiteSpace(s.NotificationReference) OrElse s.NotificationReference = notificationReference)).ToList
            End SyncLock

            Dim results As New List(Of ChannelBase.SendSimpleNotificationResult)
            For Each channel In channels
                Dim recipients = subscriptions.Where(Function(s) Not s.ChannelReference.HasValue OrElse s.ChannelReference.Value = channel.ChannelReference).
                                               SelectMany(Function(s) s.Recipients).Where(Function(r) Not String.IsNullOrWhiteSpace(r)).
                                               Select(Function(r) r.Trim).Distinct(StringComparer.InvariantCultureIgnoreCase).ToList
                If recipients.Count = 0 Then Continue For
                Dim sent = Await channel.SendSimpleNotificationAsync(params, recipients)
                If sent IsNot Nothing Then results.Add(sent)
            Next
            ExitMethod2(DebugMode.Normal, $"{results.Count} channels")
            Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult))(results)
        Catch ex As Exception
            ExitMethod2(DebugMode.Normal, "failed")
            Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult))(ReportError($"sending the notification {notificationType}", ex, True), ex)
        End Try
    End Function

    ''' <summary>
    ''' Sends without the caller waiting for the result; failures are only logged.
    ''' </summary>
    Public Async Function TriggerNotificationAsync(notificationType As NotificationTypeEnum, notificationReference As String, params As NotificationParams) As Task
        If _IsShutdown Then Return
        Dim result = Await SendNotificationAsync(notificationType, notificationReference, params)
        If result?.FailOrExceptionMessage > "" Then
            Append($"Notification {notificationType} not sent: {result.FailOrExceptionMessage}", DebugMode.Normal, DebugIndent.None)
        ElseIf result?.Result IsNot Nothing Then
            For Each failed In result.Result.Where(Function(r) Not r.FailedToSend.IsEmpty)
                Append($"Notification {notificationType} ({failed.ChannelType}) failed for: {String.Join(", ", failed.FailedToSend)}", DebugMode.Normal, DebugIndent.None)
            Next
        End If
    End Function

#End Region

End Class

End Namespace
