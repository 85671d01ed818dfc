''' <summary>
''' Three states, implicitly 0 to 2, so an unset value reads as None.
''' </summary>
Public Enum LogItemSelectedEnum
    None
    Selected
    Cut
End Enum
