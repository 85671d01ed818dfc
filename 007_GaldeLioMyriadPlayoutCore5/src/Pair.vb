''' <summary>Two values kept together, such as a segue item's peak file and its log position.</summary>
Public Class Pair(Of TFirst, TSecond)

    Public Property First As TFirst
    Public Property Second As TSecond

    Public Sub New(first As TFirst, second As TSecond)
        Me.First = first
        Me.Second = second
    End Sub

End Class
