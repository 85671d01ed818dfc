' Stand-in for LinqToTwitter: a query of a TwitterContext, run by TwitterQueryProvider when it is
' enumerated.
Imports System.Collections
Imports System.Linq.Expressions

Namespace LinqToTwitter

    Public Class TwitterQueryable(Of T)
        Implements IOrderedQueryable(Of T)

        Friend Sub New(Provider As TwitterQueryProvider)
            Me.Provider = Provider
            Expression = Expressions.Expression.Constant(Me)
        End Sub

        Public Sub New(Provider As TwitterQueryProvider, Expression As Expression)
            Me.Provider = Provider
            Me.Expression = Expression
        End Sub

        Public ReadOnly Property Expression As Expression Implements IQueryable.Expression
        Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider

        Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
            Get
                Return GetType(T)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Provider.Execute(Of IEnumerable(Of T))(Expression).GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
