''' <summary>How the indent of debug output changes.</summary>
Friend Enum DebugIndent
   ''' <summary>
   ''' None is 0, so an unset DebugIndent means no change.
   ''' </summary>
   None = 0
   Indent = 1
   Outdent = 2
   ResetIndent = 3
End Enum

''' <summary>How much debug output is written.</summary>
Public Enum DebugMode
   Off = 0
   Normal = 5
   Maximum = 10
   ''' <summary>
   ''' At 1000, AdHocDisable is numerically greater than Maximum (10).
   ''' </summary>
   AdHocDisable = 1000
End Enum
