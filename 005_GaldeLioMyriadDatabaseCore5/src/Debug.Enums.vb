Friend Enum DebugIndent As Integer
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum

''' <summary>
''' Values are ordered, so the modes can be compared by size. AdHocDisable, at 1000, is greater than
''' Maximum.
''' </summary>
Public Enum DebugMode As Integer
    Off = 0
    Normal = 5
    Maximum = 10
    AdHocDisable = 1000
End Enum
