''' <summary>
''' The priority a helper process (such as the audio editor) runs at; the values are those of
''' System.Diagnostics.ProcessPriorityClass, so one converts to the other.
''' </summary>
Public Enum ProcessPriorityEnum
    Idle = Diagnostics.ProcessPriorityClass.Idle
    BelowNormal = Diagnostics.ProcessPriorityClass.BelowNormal
    Normal = Diagnostics.ProcessPriorityClass.Normal
    AboveNormal = Diagnostics.ProcessPriorityClass.AboveNormal
End Enum
