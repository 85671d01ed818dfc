''' <summary>
''' Off is 0, Normal 5 and Maximum 10. AdHocDisable at 1000 sits far outside that range.
''' </summary>
Public Enum DebugMode
    Off = 0
    Normal = 5
    Maximum = 10
    AdHocDisable = 1000
    ' The names the playout's code (007) gives these values, and the values only it uses.
    [Error] = 2
    Warning = 3
End Enum
