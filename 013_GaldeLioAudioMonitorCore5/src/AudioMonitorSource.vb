''' <summary>
''' Where a monitor takes its levels from: a line-in (recording) device of this computer, a remote
''' level sender reached over TCP, or one of the meter buses of an external mixer.
''' </summary>
Public Class AudioMonitorSource

    Public Enum SourceTypeEnum
        LineIn = 0
        RemoteTCP = 1
        ExternalMixer = 2
    End Enum

    Public Property SourceType As SourceTypeEnum = SourceTypeEnum.LineIn

    ''' <summary>
    ''' The recording device number for LineIn; -1 is the default device.
    ''' </summary>
    Public Property LineInDeviceNumber As Integer = -1

    ''' <summary>
    ''' Host name or address of the level sender for RemoteTCP.
    ''' </summary>
    Public Property RemoteAddress As String = ""

    Public Property RemotePort As Integer

    ''' <summary>
    ''' Which meters of the external mixer are monitored: "program" or "controlroom".
    ''' </summary>
    Public Property ExternalMixerSourceReference As String = "program"

    ''' <summary>
    ''' A short description of the source, e.g. "Line in (device 2)" or "studio1:9100".
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case SourceType
            Case SourceTypeEnum.RemoteTCP : Return $"{RemoteAddress}:{RemotePort}"
            Case SourceTypeEnum.ExternalMixer : Return $"External mixer ({ExternalMixerSourceReference})"
            Case Else : Return If(LineInDeviceNumber < 0, "Line in (default device)", $"Line in (device {LineInDeviceNumber})")
        End Select
    End Function

End Class
