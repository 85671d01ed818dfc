' Stand-in for LinqToTwitter: the asynchronous ends of a query. The request runs off the caller's
' thread.
Imports System.Runtime.CompilerServices

Namespace LinqToTwitter

    Public Module QueryableExtensions

        <Extension>
        Public Function ToListAsync(Of T)(query As IQueryable(Of T)) As Task(Of List(Of T))
            Return Task.Run(Function() query.ToList)
        End Function

        <Extension>
        Public Function SingleOrDefaultAsync(Of T)(query As IQueryable(Of T)) As Task(Of T)
            Return Task.Run(Function() query.SingleOrDefault)
        End Function

    End Module

End Namespace
