''' <summary>
''' Four values 0 to 3, visible only inside this assembly.
''' </summary>
Friend Enum DebugIndent
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum
