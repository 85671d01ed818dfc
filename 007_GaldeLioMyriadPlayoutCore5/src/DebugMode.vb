''' <summary>
''' Off is 0, Normal 5 and Maximum 10. AdHocDisable at 1000 sits far outside that range.
''' </summary>
Public Enum DebugMode
    Off = 0
    Normal = 5
    Maximum = 10
    AdHocDisable = 1000
End Enum
