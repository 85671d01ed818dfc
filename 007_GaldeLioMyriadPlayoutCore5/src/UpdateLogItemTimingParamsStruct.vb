Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' What a log item timing update (QnxtAudioEngine.UpdateLogItemTimingInternalAsync) may do.
''' </summary>
Public Structure UpdateLogItemTimingParamsStruct
    ''' <summary>
    ''' Trim, drop or stretch even when the log already ends within 0.15 s of the next time point.
    ''' </summary>
    Public ForceRecalculate As Boolean
    ''' <summary>
    ''' AutoFade trimming may be worked out (e.g. only while the current item is playing).
    ''' </summary>
    Public AllowAutofadeCalculations As Boolean
    Public SilentMode As Boolean
    ''' <summary>
    ''' The log was edited, so the whole hour's duration is worked out again.
    ''' </summary>
    Public LogIsEdited As Boolean
    ''' <summary>
    ''' Wait for the split manager's lengths before timing.
    ''' </summary>
    Public SplitTimingUpdateNeeded As Boolean
    ''' <summary>
    ''' Work as if the current item had all its time to play and the controller ran it (used
    ''' with OverrideQaeState for a planned hour).
    ''' </summary>
    Public IgnoreRealtimeStatus As Boolean
    ''' <summary>
    ''' The state to work from instead of the engine's own.
    ''' </summary>
    Public OverrideQaeState As QaeState

    Public Sub New(forceRecalculate As Boolean, allowAutofadeCalculations As Boolean, silentMode As Boolean)
        Me.ForceRecalculate = forceRecalculate
        Me.AllowAutofadeCalculations = allowAutofadeCalculations
        Me.SilentMode = silentMode
    End Sub
End Structure
