' Stand-in for LinqToTwitter: runs the LINQ queries of a TwitterContext. The Where clauses
' (comparisons joined by And) become the API request's parameters; whatever follows them
' (Order By, Select ...) then runs over the answer in memory.
Imports System.Globalization
Imports System.Linq.Expressions

Namespace LinqToTwitter

    Public Class TwitterQueryProvider
        Implements IQueryProvider

        Private ReadOnly _Context As TwitterContext

        Friend Sub New(Context As TwitterContext)
            _Context = Context
        End Sub

        Public Function CreateQuery(Of TElement)(Expression As Expression) As IQueryable(Of TElement) Implements IQueryProvider.CreateQuery
            Return New TwitterQueryable(Of TElement)(Me, Expression)
        End Function

        Public Function CreateQuery(Expression As Expression) As IQueryable Implements IQueryProvider.CreateQuery
            Dim ElementType As Type = Expression.Type.GetInterfaces.Concat({Expression.Type}).First(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition Is GetType(IEnumerable(Of))).GetGenericArguments(0)
            Return CType(Activator.CreateInstance(GetType(TwitterQueryable(Of )).MakeGenericType(ElementType), Me, Expression), IQueryable)
        End Function

        Public Function Execute(Of TResult)(Expression As Expression) As TResult Implements IQueryProvider.Execute
            Dim Reader As New QueryReader(Me)
            Reader.Visit(Expression)
            Dim Answer As IQueryable = Queryable.AsQueryable(_Context.Query(Reader.Root.ElementType, Reader.Filters))
            Dim InMemory As Expression = New QueryReader(Me, Answer.Expression).Visit(Expression)
            If GetType(TResult).IsAssignableFrom(GetType(IQueryable(Of )).MakeGenericType(Answer.ElementType)) OrElse
               (GetType(TResult).IsGenericType AndAlso GetType(TResult).GetGenericTypeDefinition Is GetType(IEnumerable(Of))) Then
                Return CType(Answer.Provider.CreateQuery(InMemory), TResult)
            End If
            Return Answer.Provider.Execute(Of TResult)(InMemory)
        End Function

        Public Function Execute(Expression As Expression) As Object Implements IQueryProvider.Execute
            Return Execute(Of Object)(Expression)
        End Function

        ''' <summary>
        ''' Reads a query's Where values by member name, or (given the answer's expression) drops
        ''' the Where clauses and puts the answer in place of the query's root.
        ''' </summary>
        Private Class QueryReader
            Inherits ExpressionVisitor

            Public ReadOnly Filters As New Dictionary(Of String, String)
            Public Root As IQueryable
            Private ReadOnly _Provider As TwitterQueryProvider
            Private ReadOnly _Answer As Expression

            Public Sub New(Provider As TwitterQueryProvider, Optional Answer As Expression = Nothing)
                _Provider = Provider
                _Answer = Answer
            End Sub

            Protected Overrides Function VisitConstant(node As ConstantExpression) As Expression
                Dim Query = TryCast(node.Value, IQueryable)
                If Query Is Nothing OrElse Query.Provider IsNot _Provider Then Return node
                Root = Query
                Return If(_Answer, node)
            End Function

            Protected Overrides Function VisitMethodCall(node As MethodCallExpression) As Expression
                If node.Method.DeclaringType IsNot GetType(Queryable) OrElse node.Method.Name <> "Where" Then Return MyBase.VisitMethodCall(node)
                ' Here the Where clauses are dropped from the in-memory query, so the items in the
                ' answer are never checked against the values that were sent. LinqToTwitter
                ' instead keeps the Where over its answer and copies the request values (Type,
                ' Count, ScreenName and so on) onto each item it returns, so that the items pass.
                If _Answer IsNot Nothing Then Return Visit(node.Arguments(0))
                ReadCondition(CType(StripQuotes(node.Arguments(1)), LambdaExpression).Body)
                Return MyBase.VisitMethodCall(node)
            End Function

            Private Sub ReadCondition(Condition As Expression)
                Select Case Condition.NodeType
                    Case ExpressionType.And, ExpressionType.AndAlso
                        ReadCondition(CType(Condition, BinaryExpression).Left)
                        ReadCondition(CType(Condition, BinaryExpression).Right)
                        Return
                    Case ExpressionType.MemberAccess
                        ' A Boolean member on its own (Where tweet.IncludeEntities) asks for True.
                        Dim Flag = CType(Condition, MemberExpression)
                        If Flag.Type Is GetType(Boolean) AndAlso TypeOf Flag.Expression Is ParameterExpression Then
                            Filters(Flag.Member.Name) = "true"
                            Return
                        End If
                    Case ExpressionType.Equal, ExpressionType.GreaterThan
                        Dim Test = CType(Condition, BinaryExpression)
                        Dim Member As Expression = Test.Left
                        Dim Value As Expression = Test.Right
                        ' VB compares strings through CompareString(a, b, TextCompare) = 0.
                        Dim Compare = TryCast(Member, MethodCallExpression)
                        If Compare IsNot Nothing AndAlso Compare.Method.Name = "CompareString" Then
                            Member = Compare.Arguments(0)
                            Value = Compare.Arguments(1)
                        End If
                        Dim Field = TryCast(Unwrap(Member), MemberExpression)
                        If Field IsNot Nothing AndAlso TypeOf Field.Expression Is ParameterExpression Then
                            Dim Result As Object = Expressions.Expression.Lambda(Of Func(Of Object))(Expressions.Expression.Convert(Unwrap(Value), GetType(Object))).Compile()()
                            Filters(Field.Member.Name & If(Condition.NodeType = ExpressionType.GreaterThan, ">", "")) = FormatValue(Result)
                            Return
                        End If
                End Select
                Throw New NotSupportedException("This stand-in cannot send the condition " & Condition.ToString & ".")
            End Sub

            ''' <summary>Drops conversions (Convert, CType, VB's Conversions.ToX) around a value.</summary>
            Private Shared Function Unwrap(Node As Expression) As Expression
                Do
                    If Node.NodeType = ExpressionType.Convert OrElse Node.NodeType = ExpressionType.ConvertChecked Then
                        Node = CType(Node, UnaryExpression).Operand
                    ElseIf TypeOf Node Is MethodCallExpression AndAlso CType(Node, MethodCallExpression).Method.Name.StartsWith("To") AndAlso CType(Node, MethodCallExpression).Arguments.Count = 1 Then
                        Node = CType(Node, MethodCallExpression).Arguments(0)
                    Else
                        Return Node
                    End If
                Loop
            End Function

            Private Shared Function StripQuotes(Node As Expression) As Expression
                Return If(Node.NodeType = ExpressionType.Quote, CType(Node, UnaryExpression).Operand, Node)
            End Function

            Private Shared Function FormatValue(Value As Object) As String
                If TypeOf Value Is Boolean Then Return Value.ToString.ToLower
                ' The API names these by word (tweet_mode=extended, result_type=mixed).
                If TypeOf Value Is TweetMode OrElse TypeOf Value Is ResultType Then Return Value.ToString.ToLower
                If TypeOf Value Is [Enum] Then Return Convert.ToInt64(Value).ToString
                Return Convert.ToString(Value, CultureInfo.InvariantCulture)
            End Function

        End Class

    End Class

End Namespace
