' Stand-in for PushoverDotNet's message and priority types (PushoverDotNet is not served on
' NuGet): the fields PushoverClient.Push sends.
Namespace PushoverDotNet
    Public Enum MessagePriority
        Lowest = -2
        Low = -1
        Normal = 0
        High = 1
        Emergency = 2
    End Enum

    Public Class PushoverMessageBase
        Public Property User As String
        Public Property Title As String
        Public Property Message As String
        Public Property Priority As MessagePriority = MessagePriority.Normal
        ''' <summary>
        ''' Seconds between repeats of an emergency message.
        ''' </summary>
        Public Property Retry As Integer
        ''' <summary>
        ''' Seconds an emergency message is repeated for.
        ''' </summary>
        Public Property Expiration As Integer
    End Class
End Namespace
