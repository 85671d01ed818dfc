' Stand-in for GaldeLio.HardwareServiceCore5.HardwareLineTypeEnum (hardware server client): what a
' line can do, as bit flags, so a required type is matched with And.
Namespace GaldeLio.HardwareServiceCore5
    <Flags>
    Public Enum HardwareLineTypeEnum
        None = 0
        ''' <summary>A line the device reports (a button, a fader start).</summary>
        Input = 1
        ''' <summary>A line the device drives (a lamp, a relay).</summary>
        Output = 2
        Playback = Output
        Playout = Output
        InputOutput = Input Or Output
    End Enum
End Namespace
