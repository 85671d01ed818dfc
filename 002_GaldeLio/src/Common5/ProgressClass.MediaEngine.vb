Namespace Common5
Partial Public Class ProgressClass
    ''' <summary>
    ''' True when the display shows one line per action, so a job adds an action for each step
    ''' rather than changing one caption.
    ''' </summary>
    Public Property MultiLine As Boolean

    ''' <summary>Adds a new, empty action and returns its index.</summary>
    Public Function AddAction() As Integer
        Return AddAction(New ProgressItem())
    End Function
End Class
End Namespace
