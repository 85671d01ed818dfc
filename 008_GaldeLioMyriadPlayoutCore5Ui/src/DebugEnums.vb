''' <summary>
''' Named indentation actions and numeric debug levels; DebugMode rises with verbosity, with
''' AdHocDisable set apart.
''' </summary>
Friend Enum DebugIndent As Integer
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum

Public Enum DebugMode As Integer
    Off = 0
    Normal = 5
    Maximum = 10
    AdHocDisable = 1000
End Enum
