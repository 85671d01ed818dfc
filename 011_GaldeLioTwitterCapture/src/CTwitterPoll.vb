''' <summary>
''' One subscribed feed: the Twitter screen name to poll, the window that receives its tweets, and
''' the ID of the newest tweet that window has been sent.
''' </summary>
Public Class CTwitterPoll

    Public Property ScreenName As String
    Public Property NotifyHWND As Integer
    Public Property LastTweetIDReceived As Decimal

    Public Sub New(ByVal ScreenName As String, ByVal NotifyHWND As String, ByVal LastTweetID As Decimal)

        Me.ScreenName = ScreenName
        Me.NotifyHWND = CInt(NotifyHWND)
        Me.LastTweetIDReceived = LastTweetID

    End Sub

End Class
