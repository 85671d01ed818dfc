''' <summary>A cell of a list file row that could not be read as its column's field.</summary>
Public Class ParseError
    Public Property Column As Integer
    Public Property Message As String = ""

    Public Overrides Function ToString() As String
        Return $"Column {Column}: {Message}"
    End Function
End Class
