''' <summary>
''' Four positions numbered 0 to 3; Single and End are bracketed because they are Visual Basic
''' keywords.
''' </summary>
Public Enum TimingParamEnum
    [Single]
    Start
    Middle
    [End]
End Enum
