' Declares combinable bit flags for log work outcomes, so partial success and failure can coexist.
Partial Public Class AutoSchedule

    <Flags>
    Private Enum LogWorkResultFlags As Integer
        NoWorkNeeded = 0
        SomeSuccess = 1
        SomeFailed = 2
    End Enum

End Class
