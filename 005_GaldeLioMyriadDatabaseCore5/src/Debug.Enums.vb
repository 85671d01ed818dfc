Friend Enum DebugIndent As Integer
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum

''' <summary>
''' Values are ordered, so the modes can be compared by size. AdHocDisable, at 1000, is greater than
''' Maximum. They follow Common5's DebugMode levels, which the debug log compares against.
''' </summary>
Public Enum DebugMode As Integer
    Off = 0
    [Error] = 2
    ErrorReports = [Error]
    Warning = 3
    Normal = 5
    Info = Normal
    Medium = 7
    Maximum = 10
    Verbose = Maximum
    Trivial = Maximum
    AdHocDisable = 1000
End Enum
