Partial Public Class LogItem

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An item of the log with this reference; 0 for an item the playout makes that is not (yet) in
    ''' the log.
    ''' </summary>
    Public Sub New(reference As Integer)
        Me.Reference = reference
    End Sub

End Class
