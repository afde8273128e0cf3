' Small working stand-in for ServiceStack.OrmLite, written from the callers: lambdas to parameterised SQL.
Imports System.Collections
Imports System.Linq.Expressions
Imports System.Reflection

Namespace Global.ServiceStack.OrmLite

    ''' <summary>
    ''' Turns the lambdas the callers pass into SQL: comparisons (=, &lt;&gt;, &lt;, &lt;=, &gt;, &gt;=, also in the
    ''' VB forms that call Operators.CompareString/CompareObjectXxx), AndAlso, OrElse, Not, a Boolean
    ''' member on its own, Nothing comparisons as IS NULL, HasValue, list.Contains(x.Col) as IN. Any part
    ''' that does not use the lambda's parameter (captured variables and members) is evaluated and sent
    ''' as a parameter. With qualify, columns carry their table (for joins).
    ''' </summary>
    Friend NotInheritable Class SqlTranslator
        Private ReadOnly _ps As SqlParams
        Private ReadOnly _qualify As Boolean

        Public Sub New(ps As SqlParams, qualify As Boolean)
            _ps = ps
            _qualify = qualify
        End Sub

        Public Function Predicate(lambda As LambdaExpression) As String
            Return Pred(lambda.Body)
        End Function

        ''' <summary>The columns a field lambda names (x.A, New With {x.A, .B = x.C}), with their aliases.</summary>
        Public Function Fields(lambda As LambdaExpression) As List(Of KeyValuePair(Of String, String))
            Dim res As New List(Of KeyValuePair(Of String, String))
            Dim body = StripConvert(lambda.Body)
            Select Case body.NodeType
                Case ExpressionType.[New]
                    Dim ne = DirectCast(body, NewExpression)
                    For i = 0 To ne.Arguments.Count - 1
                        Dim name = If(ne.Members IsNot Nothing, MemberName(ne.Members(i)), Nothing)
                        res.Add(New KeyValuePair(Of String, String)(ColumnSql(ne.Arguments(i)), name))
                    Next
                Case ExpressionType.MemberInit
                    For Each b As MemberAssignment In DirectCast(body, MemberInitExpression).Bindings
                        res.Add(New KeyValuePair(Of String, String)(ColumnSql(b.Expression), b.Member.Name))
                    Next
                Case Else
                    res.Add(New KeyValuePair(Of String, String)(ColumnSql(body), Nothing))
            End Select
            Return res
        End Function

        ''' <summary>The property names a field lambda reads from its parameter.</summary>
        Public Shared Function FieldNames(lambda As LambdaExpression) As List(Of String)
            Dim body = StripConvert(lambda.Body)
            Dim args As IEnumerable(Of Expression)
            Select Case body.NodeType
                Case ExpressionType.[New] : args = DirectCast(body, NewExpression).Arguments
                Case ExpressionType.MemberInit : args = DirectCast(body, MemberInitExpression).Bindings.Cast(Of MemberAssignment).Select(Function(b) b.Expression)
                Case Else : args = {body}
            End Select
            Return args.Select(Function(a) ParamMember(a).Member.Name).ToList()
        End Function

        Public Function FieldsSql(lambda As LambdaExpression) As String
            Return String.Join(", ", Fields(lambda).Select(Function(f) If(f.Value Is Nothing OrElse OrmMap.Quote(f.Value) = LastPart(f.Key), f.Key, f.Key & " AS " & OrmMap.Quote(f.Value))))
        End Function

        Private Shared Function LastPart(col As String) As String
            Dim i = col.LastIndexOf(".""")
            Return If(i < 0, col, col.Substring(i + 1))
        End Function

        Private Shared Function MemberName(m As MemberInfo) As String
            Return If(m.Name.StartsWith("get_"), m.Name.Substring(4), m.Name)
        End Function

        Private Shared Function StripConvert(e As Expression) As Expression
            While e.NodeType = ExpressionType.Convert OrElse e.NodeType = ExpressionType.ConvertChecked OrElse e.NodeType = ExpressionType.Quote
                e = DirectCast(e, UnaryExpression).Operand
            End While
            Return e
        End Function

        ''' <summary>x.Col (through conversions and .Value of a Nullable), or Nothing.</summary>
        Private Shared Function ParamMember(e As Expression) As MemberExpression
            e = StripConvert(e)
            If e.NodeType <> ExpressionType.MemberAccess Then Return Nothing
            Dim m = DirectCast(e, MemberExpression)
            If m.Expression Is Nothing Then Return Nothing
            Dim inner = StripConvert(m.Expression)
            If inner.NodeType = ExpressionType.Parameter Then Return m
            If m.Member.Name = "Value" AndAlso Nullable.GetUnderlyingType(m.Expression.Type) IsNot Nothing Then Return ParamMember(m.Expression)
            Return Nothing
        End Function

        Private Function ColumnSql(e As Expression) As String
            Dim m = ParamMember(e)
            If m Is Nothing Then Throw New NotSupportedException("OrmLite: not a column: " & e.ToString())
            Dim col = OrmMap.Quote(m.Member.Name)
            If _qualify Then col = OrmMap.TableOf(StripConvert(m.Expression).Type) & "." & col
            Return col
        End Function

        Private Shared Function UsesParam(e As Expression) As Boolean
            Dim f As New ParamFinder()
            f.Visit(e)
            Return f.Found
        End Function

        Private NotInheritable Class ParamFinder
            Inherits ExpressionVisitor
            Public Found As Boolean
            Protected Overrides Function VisitParameter(node As ParameterExpression) As Expression
                Found = True
                Return node
            End Function
        End Class

        ''' <summary>The value of a part that does not use the parameter.</summary>
        Private Shared Function Eval(e As Expression) As Object
            Select Case e.NodeType
                Case ExpressionType.Constant
                    Return DirectCast(e, ConstantExpression).Value
                Case ExpressionType.MemberAccess
                    Dim m = DirectCast(e, MemberExpression)
                    Dim target = If(m.Expression Is Nothing, Nothing, Eval(m.Expression))
                    If m.Expression Is Nothing OrElse target IsNot Nothing Then
                        Dim fi = TryCast(m.Member, FieldInfo)
                        If fi IsNot Nothing Then Return fi.GetValue(target)
                        Dim pi = TryCast(m.Member, PropertyInfo)
                        If pi IsNot Nothing Then Return pi.GetValue(target)
                    End If
            End Select
            Return Expression.Lambda(Of Func(Of Object))(Expression.Convert(e, GetType(Object))).Compile()()
        End Function

        Private Function Pred(e As Expression) As String
            If Not UsesParam(e) Then
                Dim v = Eval(e)
                Return If(v IsNot Nothing AndAlso CBool(v), "TRUE", "FALSE")
            End If
            Select Case e.NodeType
                Case ExpressionType.Convert, ExpressionType.ConvertChecked
                    Return Pred(DirectCast(e, UnaryExpression).Operand)
                Case ExpressionType.AndAlso, ExpressionType.And
                    Dim b = DirectCast(e, BinaryExpression)
                    Return "(" & Pred(b.Left) & " AND " & Pred(b.Right) & ")"
                Case ExpressionType.OrElse, ExpressionType.Or
                    Dim b = DirectCast(e, BinaryExpression)
                    Return "(" & Pred(b.Left) & " OR " & Pred(b.Right) & ")"
                Case ExpressionType.Not
                    Return "NOT (" & Pred(DirectCast(e, UnaryExpression).Operand) & ")"
                Case ExpressionType.Equal, ExpressionType.NotEqual, ExpressionType.LessThan, ExpressionType.LessThanOrEqual,
                     ExpressionType.GreaterThan, ExpressionType.GreaterThanOrEqual
                    Dim b = DirectCast(e, BinaryExpression)
                    Return Compare(e.NodeType, b.Left, b.Right)
                Case ExpressionType.Call
                    Return CallPred(DirectCast(e, MethodCallExpression))
                Case ExpressionType.MemberAccess
                    Dim m = DirectCast(e, MemberExpression)
                    If m.Member.Name = "HasValue" AndAlso ParamMember(m.Expression) IsNot Nothing Then Return ColumnSql(m.Expression) & " IS NOT NULL"
                    Return ColumnSql(e) & " = TRUE"
            End Select
            Throw New NotSupportedException("OrmLite: unsupported condition: " & e.ToString())
        End Function

        Private Shared ReadOnly CompareCalls As New Dictionary(Of String, ExpressionType) From {
            {"CompareObjectEqual", ExpressionType.Equal}, {"ConditionalCompareObjectEqual", ExpressionType.Equal},
            {"CompareObjectNotEqual", ExpressionType.NotEqual}, {"ConditionalCompareObjectNotEqual", ExpressionType.NotEqual},
            {"CompareObjectLess", ExpressionType.LessThan}, {"ConditionalCompareObjectLess", ExpressionType.LessThan},
            {"CompareObjectLessEqual", ExpressionType.LessThanOrEqual}, {"ConditionalCompareObjectLessEqual", ExpressionType.LessThanOrEqual},
            {"CompareObjectGreater", ExpressionType.GreaterThan}, {"ConditionalCompareObjectGreater", ExpressionType.GreaterThan},
            {"CompareObjectGreaterEqual", ExpressionType.GreaterThanOrEqual}, {"ConditionalCompareObjectGreaterEqual", ExpressionType.GreaterThanOrEqual}}

        Private Function CallPred(c As MethodCallExpression) As String
            If c.Method.Name = "Contains" Then
                Dim list As Expression = Nothing, item As Expression = Nothing
                If c.Object IsNot Nothing AndAlso c.Arguments.Count = 1 Then
                    list = c.Object : item = c.Arguments(0)
                ElseIf c.Object Is Nothing AndAlso c.Arguments.Count = 2 Then
                    list = c.Arguments(0) : item = c.Arguments(1)
                End If
                If list IsNot Nothing AndAlso Not UsesParam(list) AndAlso ParamMember(item) IsNot Nothing Then
                    Dim values = TryCast(Eval(list), IEnumerable)
                    If values Is Nothing OrElse TypeOf values Is String Then Throw New NotSupportedException("OrmLite: Contains needs a list: " & c.ToString())
                    Return OrmMap.InList(ColumnSql(item), values, _ps)
                End If
            End If
            If CompareCalls.ContainsKey(c.Method.Name) AndAlso c.Arguments.Count >= 2 Then
                Return Compare(CompareCalls(c.Method.Name), c.Arguments(0), c.Arguments(1))
            End If
            Throw New NotSupportedException("OrmLite: unsupported call: " & c.ToString())
        End Function

        Private Function Compare(op As ExpressionType, l As Expression, r As Expression) As String
            ' VB compares strings (and some other types) as Compare(a, b) op 0.
            Dim lc = TryCast(StripConvert(l), MethodCallExpression)
            If lc IsNot Nothing AndAlso lc.Object Is Nothing AndAlso lc.Method.Name.StartsWith("Compare") AndAlso lc.Arguments.Count >= 2 AndAlso
               Not UsesParam(r) AndAlso IsZero(Eval(r)) Then
                l = lc.Arguments(0) : r = lc.Arguments(1)
            End If
            Dim opSql As String
            Select Case op
                Case ExpressionType.Equal : opSql = " = "
                Case ExpressionType.NotEqual : opSql = " <> "
                Case ExpressionType.LessThan : opSql = " < "
                Case ExpressionType.LessThanOrEqual : opSql = " <= "
                Case ExpressionType.GreaterThan : opSql = " > "
                Case Else : opSql = " >= "
            End Select
            For Each pair In {Tuple.Create(l, r), Tuple.Create(r, l)}
                If Not UsesParam(pair.Item2) AndAlso Eval(pair.Item2) Is Nothing Then
                    If op = ExpressionType.Equal Then Return Value(pair.Item1) & " IS NULL"
                    If op = ExpressionType.NotEqual Then Return Value(pair.Item1) & " IS NOT NULL"
                    Return "FALSE"
                End If
            Next
            Return Value(l) & opSql & Value(r)
        End Function

        Private Shared Function IsZero(v As Object) As Boolean
            Return v IsNot Nothing AndAlso (TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short) AndAlso Convert.ToInt64(v) = 0
        End Function

        Private Function Value(e As Expression) As String
            If Not UsesParam(e) Then Return _ps.Add(Eval(e))
            If ParamMember(e) IsNot Nothing Then Return ColumnSql(e)
            Select Case e.NodeType
                Case ExpressionType.Convert, ExpressionType.ConvertChecked
                    Return Value(DirectCast(e, UnaryExpression).Operand)
                Case ExpressionType.Add, ExpressionType.Subtract, ExpressionType.Multiply
                    Dim b = DirectCast(e, BinaryExpression)
                    Dim op = If(e.NodeType = ExpressionType.Add, " + ", If(e.NodeType = ExpressionType.Subtract, " - ", " * "))
                    Return "(" & Value(b.Left) & op & Value(b.Right) & ")"
            End Select
            Throw New NotSupportedException("OrmLite: unsupported value: " & e.ToString())
        End Function

    End Class

End Namespace
