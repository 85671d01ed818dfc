Imports GaldeLio.MyriadDatabaseCore5

Partial Public Class QnxtAudioEngine

#Region "Event types"

    ''' <summary>
    ''' Who or what pressed Go (started the next item now)
    ''' </summary>
    Public Enum QaeGoReasonEnum
        Unknown = 0
        Button = 1
        Keyboard = 2
        Hardware = 3
        Command = 4
        Remote = 5
        ''' <summary>A player asked for its item to be played</summary>
        Player = 6
        ''' <summary>Play was pressed on an item in the dashboard</summary>
        DashboardPlay = 7
    End Enum

    Public Class ModeChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property NewMode As DbCoreShared.QaeModeEnum
        Public ReadOnly Property Reason As IQae.ChangeModeReasonEnum

        Public Sub New(newMode As DbCoreShared.QaeModeEnum, reason As IQae.ChangeModeReasonEnum)
            Me.NewMode = newMode
            Me.Reason = reason
        End Sub
    End Class

    ''' <summary>
    ''' An AutoFade pass over the log (starting, abandoned or finished)
    ''' </summary>
    Public Class AutoTrimProcessEventArgs
        Inherits EventArgs

        ''' <summary>The hour whose items are trimmed, dropped or restored</summary>
        Public Property AutoTrimmedHourUtc As Date
    End Class

    Public Delegate Sub ModeChangedEventEventHandler(sender As QnxtAudioEngine, e As ModeChangedEventArgs)
    Public Delegate Sub ItemCompletedEventEventHandler(sender As QnxtAudioEngine, e As QaeItemEventArgs)
    Public Delegate Sub PreviewActiveItemPromotedEventEventHandler(sender As QnxtAudioEngine, e As QaeItemEventArgs)
    Public Delegate Sub ActiveItemPromotedEventEventHandler(sender As QnxtAudioEngine, e As QaeItemEventArgs)
    Public Delegate Sub GoPressedEventEventHandler(sender As QnxtAudioEngine, reason As QaeGoReasonEnum)
    Public Delegate Sub LogPlaybackTransferredEventHandler(sender As QnxtAudioEngine, transfer As SmartTransfer)

#End Region

End Class
