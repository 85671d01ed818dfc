Namespace Common5
''' <summary>
''' How much debug output is written. Values are ordered, so the modes can be compared by size:
''' a line is written when its mode is not above the current ___BRDebug.DebugMode.
''' AdHocDisable, at 1000, is above every mode, so lines given it are not written.
''' </summary>
Public Enum DebugMode As Integer
    Off = 0
    Force = 1
    [Error] = 2
    Warning = 3
    Normal = 5
    High = 7
    Maximum = 10
    AdHocDisable = 1000
End Enum

''' <summary>How the indent of debug output changes around a line.</summary>
Public Enum DebugIndent As Integer
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum
End Namespace
