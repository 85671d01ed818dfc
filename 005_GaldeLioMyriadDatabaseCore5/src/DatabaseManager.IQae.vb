' Declares playout mode control: ChangeModeAsync takes a ChangeModeParams naming the log sequence
' to start from, the target mode and the reason, and ChangeToStandbyMode stops playing the log.
' ChangeModeReasonEnum lists why a change was asked for, numbered from zero with NotChanged.
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports System.Diagnostics

Public Interface IQae


    Function ChangeModeAsync(params As ChangeModeParams) As Task(Of Boolean)

    ''' <summary>
    ''' Stops playing the log (Standby) for a reason; with clearNonRunningItems the players' items
    ''' that are not running are cleared.
    ''' </summary>
    Sub ChangeToStandbyMode(reason As ChangeModeReasonEnum, clearNonRunningItems As Boolean)

    Class ChangeModeParams

        Public StartSequence As LogItemSequence 'actual log sequence Switching to Qae
        Public NewMode As DbCoreShared.QaeModeEnum

        Public Reason As ChangeModeReasonEnum
        Public PromptStartAfterCurrent As Boolean = True
        Public StartAfterItemInPlayer As Integer = 0
        Public AdoptExistingRunningQaeItems As Boolean = True
        Public ForceTakeOnAirControl As Boolean = False
        Public SilentMode As Boolean = False
        Public ActualHourStartItem As ILog.HourStartItem
        Public TimeTaken As Stopwatch
        ''' <summary>
        ''' Created with each instance, so entries can be added without creating the dictionary
        ''' first.
        ''' </summary>
        Public MetricsProps As New Dictionary(Of String, String)

        Public Overrides Function ToString() As String
            ' Calls StartSequence.ToString, so StartSequence must be assigned first or a
            ' NullReferenceException is thrown.
            Return String.Format("StartSequence:{0},NewMode:{1},Reason:{2},StartAfterPlayer:{3}/PromptStartAfterCurrent:{4},ForceTakeOnAirControl:{5}", StartSequence.ToString, NewMode, Reason, StartAfterItemInPlayer, PromptStartAfterCurrent, ForceTakeOnAirControl)
        End Function

    End Class

    Enum ChangeModeReasonEnum
        NotChanged '0 = Don't change anything
        AutoRestart '1 = Auto Restart after Considerable Silence
        Command
        RemoteSvcCall
        Toggle
        Menu
        Buttons
        HourStartLogItem
        HourStartMouse
        Hardware
        Exiting
        OnAirControlChanged
        DatabaseClosed
        LogEnd
        StationClosed
        TransferringToComputer
        Unknown
        StartOfHour
        HourChangeOver
        CrashStart
        EndAtHour
        ListEnded
    End Enum

End Interface
