' Stand-in for the GaldeLio SMX 5 mixer engine library (a device engine, not rebuilt): library
' start-up and the engine's constants.
Namespace GaldeLio.Smx5
    Public Class SmxTypes
        Public Enum AudioSourceTypeEnum
            File = 0
            Radio = 1
            LineIn = 2
        End Enum

        Public Enum AudioEndReachedReasonEnum
            EndReached = 0
            FormatChanged = 1
            MaxDurationReached = 2
            SourceError = 3
        End Enum

        ''' <summary>Closed and Opening (0 and 1) are the states without open media.</summary>
        Public Enum PlayerStateEnum
            Closed = 0
            Opening = 1
            Cued = 2
            Playing = 3
            Paused = 4
            Stopped = 5
        End Enum

        Public Enum ExitLoopEnum
            JumpToEnd = 0
            JumpToAfter = 1
        End Enum
    End Class

    Public Class Smx
        Inherits SmxTypes

        Public Const MaxLoops As Integer = 16
        Public Shared Property EnableMfStreamMetadata As Boolean
        Public Shared Property OpenTimeout As TimeSpan = TimeSpan.FromSeconds(10)
        Public Shared ReadOnly Property IsInitialised As Boolean
        Public Shared ReadOnly Property DebugMode As Integer

        Public Shared Sub InitialiseLibrary(debugMode As Integer)
            _DebugMode = debugMode
            _IsInitialised = True
        End Sub

        Public Shared Sub TerminateLibrary()
            _IsInitialised = False
        End Sub
    End Class

    ''' <summary>The output devices: the stand-in engine renders to one silent device.</summary>
    Public Class SmxDeviceEnumerator
        Public Shared ReadOnly Property RenderDevices As IReadOnlyList(Of SmxDeviceInfo) = {New SmxDeviceInfo(0, "Stand-in output")}
    End Class

    Public Class SmxDeviceInfo
        Public Sub New(index As Integer, name As String)
            Me.Index = index
            Me.Name = name
        End Sub
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Name As String
    End Class

    Public Class SmxOpenSourceParams
        Public Property AudioSource As String
        Public Property SourceType As SmxTypes.AudioSourceTypeEnum
        Public Property OutputDevice As SmxDeviceInfo
        Public Property Channels As Integer
        Public Property OpenTimeout As TimeSpan
        Public Property Rate As Single = 1
        Public Property PreservePitch As Boolean
    End Class
End Namespace
