Namespace Common5
    ''' <summary>
    ''' The state of a hardware (GPIO) line, or what to do to it. A line that is open is off and a
    ''' closed one is on, so Open, Clear and TurnOff share Off's value and Closed, Set and TurnOn
    ''' share On's; Short is a Pulse. Start, SetState, Finish and Pause are the actions a log event
    ''' asks of a line.
    ''' </summary>
    Public Enum HardwareLineStateEnum
        Off = 0
        Open = Off
        Clear = Off
        TurnOff = Off
        [On] = 1
        Closed = [On]
        [Set] = [On]
        TurnOn = [On]
        Flash = 2
        Pulse = 3
        [Short] = Pulse
        Start = 4
        SetState = 5
        Finish = 6
        Pause = 7
    End Enum
End Namespace
