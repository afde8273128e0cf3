' Small working stand-in for ServiceStack.OrmLite, written from the callers: lambdas to parameterised SQL.
Imports System.Collections
Imports System.Linq.Expressions
Imports System.Reflection

Namespace Global.ServiceStack.OrmLite

    ''' <summary>
    ''' Turns the lambdas the callers pass into SQL: comparisons (=, &lt;&gt;, &lt;=, &gt;=), AndAlso, OrElse, a
    ''' Boolean member on its own, Nothing comparisons as IS NULL, list.Contains(x.Col) as IN. Any part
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
                Case ExpressionType.AndAlso
                    Dim b = DirectCast(e, BinaryExpression)
                    Return "(" & Pred(b.Left) & " AND " & Pred(b.Right) & ")"
                Case ExpressionType.OrElse
                    Dim b = DirectCast(e, BinaryExpression)
                    Return "(" & Pred(b.Left) & " OR " & Pred(b.Right) & ")"
                ' Only =, <>, <= and >= are translated here; < and >, arithmetic and other binary
                ' operators fall through to the NotSupportedException below, whereas
                ' ServiceStack.OrmLite's own expression visitor translates them.
                Case ExpressionType.Equal, ExpressionType.NotEqual, ExpressionType.LessThanOrEqual, ExpressionType.GreaterThanOrEqual
                    Dim b = DirectCast(e, BinaryExpression)
                    Return Compare(e.NodeType, b.Left, b.Right)
                Case ExpressionType.Call
                    Return CallPred(DirectCast(e, MethodCallExpression))
                Case ExpressionType.MemberAccess
                    Return ColumnSql(e) & " = TRUE"
            End Select
            Throw New NotSupportedException("OrmLite: unsupported condition: " & e.ToString())
        End Function

        Private Function CallPred(c As MethodCallExpression) As String
            ' Only Contains on a captured list becomes IN; a string's Contains, StartsWith and
            ' EndsWith throw here, while ServiceStack.OrmLite turns them into LIKE conditions.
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
            Throw New NotSupportedException("OrmLite: unsupported call: " & c.ToString())
        End Function

        Private Function Compare(op As ExpressionType, l As Expression, r As Expression) As String
            Dim opSql As String
            Select Case op
                Case ExpressionType.Equal : opSql = " = "
                Case ExpressionType.NotEqual : opSql = " <> "
                Case ExpressionType.LessThanOrEqual : opSql = " <= "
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

        Private Function Value(e As Expression) As String
            If Not UsesParam(e) Then Return _ps.Add(Eval(e))
            If ParamMember(e) IsNot Nothing Then Return ColumnSql(e)
            Select Case e.NodeType
                Case ExpressionType.Convert, ExpressionType.ConvertChecked
                    Return Value(DirectCast(e, UnaryExpression).Operand)
            End Select
            Throw New NotSupportedException("OrmLite: unsupported value: " & e.ToString())
        End Function

    End Class

End Namespace
