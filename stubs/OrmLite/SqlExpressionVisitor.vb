' Small working stand-in for ServiceStack.OrmLite, written from the callers: the single-table SELECT builder of CreateExpression.
Imports System.Linq.Expressions

Namespace Global.ServiceStack.OrmLite

    ''' <summary>
    ''' A SELECT on the table of T. Where replaces the condition, And adds to it (both change this
    ''' builder and return it). ToSelectStatement gives the text; its parameters go with it.
    ''' </summary>
    Public Class SqlExpressionVisitor(Of T)
        Friend ReadOnly Params As New SqlParams()
        Private _fields As String
        Private _distinct As Boolean
        Private _where As String
        Private _orderBy As String

        Private Function Translator() As SqlTranslator
            Return New SqlTranslator(Params, False)
        End Function

        ''' <summary>All columns.</summary>
        Public Function [Select]() As SqlExpressionVisitor(Of T)
            _fields = Nothing
            _distinct = False
            Return Me
        End Function

        Public Function [Select](Of TKey)(fields As Expression(Of Func(Of T, TKey))) As SqlExpressionVisitor(Of T)
            _fields = Translator().FieldsSql(fields)
            _distinct = False
            Return Me
        End Function

        Public Function SelectDistinct(Of TKey)(fields As Expression(Of Func(Of T, TKey))) As SqlExpressionVisitor(Of T)
            _fields = Translator().FieldsSql(fields)
            _distinct = True
            Return Me
        End Function

        Public Function Where(predicate As Expression(Of Func(Of T, Boolean))) As SqlExpressionVisitor(Of T)
            _where = Translator().Predicate(predicate)
            Return Me
        End Function

        Public Function [And](predicate As Expression(Of Func(Of T, Boolean))) As SqlExpressionVisitor(Of T)
            Dim cond = Translator().Predicate(predicate)
            _where = If(_where Is Nothing, cond, "(" & _where & ") AND " & cond)
            Return Me
        End Function

        Public Function OrderByDescending(Of TKey)(keySelector As Expression(Of Func(Of T, TKey))) As SqlExpressionVisitor(Of T)
            _orderBy = String.Join(", ", Translator().Fields(keySelector).Select(Function(f) f.Key & " DESC"))
            Return Me
        End Function

        Friend Function BuildSql(defaultOrder As String) As String
            Dim sql = "SELECT " & If(_distinct, "DISTINCT ", "") & If(_fields, "*") & " FROM " & OrmMap.TableOf(GetType(T))
            If _where IsNot Nothing Then sql &= " WHERE " & _where
            ' When OrderByDescending was never called, the Select extension passes "id" here, so
            ' its rows come ordered by id. The real OrmLite adds no such default order.
            Dim order = If(_orderBy, defaultOrder)
            If order IsNot Nothing Then sql &= " ORDER BY " & order
            Return sql
        End Function

        Public Function ToSelectStatement() As String
            Return SqlParams.Register(BuildSql(Nothing), Params)
        End Function
    End Class

End Namespace
