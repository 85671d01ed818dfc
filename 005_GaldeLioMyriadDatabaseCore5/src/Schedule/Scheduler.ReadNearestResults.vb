Namespace Schedule

Partial Public Class Scheduler

    Partial Public Class ReadNearestResults

        ''' <summary>Every play read, earlier and later ones together, oldest first (Utc).</summary>
        Public Function GetAllPlays() As List(Of Date)
            Return PreviousPlaysUtc.Concat(NextPlaysUtc).OrderBy(Function(d) d).ToList
        End Function

    End Class

End Class
End Namespace
