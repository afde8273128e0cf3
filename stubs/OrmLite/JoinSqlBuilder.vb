' Small working stand-in for ServiceStack.OrmLite, written from the callers: the SELECT ... JOIN builder.
Imports System.Linq.Expressions

Namespace Global.ServiceStack.OrmLite

    ''' <summary>
    ''' A SELECT from the table of TBasePoco with inner joins; columns and conditions carry their
    ''' table. Every call changes this builder and returns it. ToSql gives the text; its parameters go
    ''' with it.
    ''' </summary>
    Public Class JoinSqlBuilder(Of TNewPoco, TBasePoco)
        Private ReadOnly _params As New SqlParams()
        Private ReadOnly _columns As New List(Of String)
        Private ReadOnly _joins As New List(Of String)
        Private ReadOnly _where As New List(Of String)
        Private _distinct As Boolean

        Private Function Translator() As SqlTranslator
            Return New SqlTranslator(_params, True)
        End Function

        Public Function [Select](Of T)(selectColumns As Expression(Of Func(Of T, Object))) As JoinSqlBuilder(Of TNewPoco, TBasePoco)
            _columns.Add(Translator().FieldsSql(selectColumns))
            Return Me
        End Function

        Public Function SelectAll(Of T)() As JoinSqlBuilder(Of TNewPoco, TBasePoco)
            _columns.Add(OrmMap.TableOf(GetType(T)) & ".*")
            Return Me
        End Function

        Public Function SelectDistinct() As JoinSqlBuilder(Of TNewPoco, TBasePoco)
            _distinct = True
            Return Me
        End Function

        Public Function Join(Of TSourceTable, TDestinationTable)(sourceColumn As Expression(Of Func(Of TSourceTable, Object)),
                                                                 destinationColumn As Expression(Of Func(Of TDestinationTable, Object))) As JoinSqlBuilder(Of TNewPoco, TBasePoco)
            Dim tr = Translator()
            _joins.Add(" INNER JOIN " & OrmMap.TableOf(GetType(TDestinationTable)) & " ON " &
                       tr.Fields(sourceColumn)(0).Key & " = " & tr.Fields(destinationColumn)(0).Key)
            Return Me
        End Function

        Public Function Where(Of T)(predicate As Expression(Of Func(Of T, Boolean))) As JoinSqlBuilder(Of TNewPoco, TBasePoco)
            _where.Add(Translator().Predicate(predicate))
            Return Me
        End Function

        Public Function [And](Of T)(predicate As Expression(Of Func(Of T, Boolean))) As JoinSqlBuilder(Of TNewPoco, TBasePoco)
            Return Where(predicate)
        End Function

        Public Function ToSql() As String
            Dim sql = "SELECT " & If(_distinct, "DISTINCT ", "") &
                If(_columns.Count = 0, OrmMap.TableOf(GetType(TBasePoco)) & ".*", String.Join(", ", _columns)) &
                " FROM " & OrmMap.TableOf(GetType(TBasePoco)) & String.Concat(_joins)
            If _where.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", _where)
            ' In this stub, parameter values stay outside the text and are tied to this exact
            ' String instance until SqlList, SqlScalar or Lookup runs it, so SQL built by
            ' concatenating onto this string loses them. ServiceStack's JoinSqlBuilder instead
            ' writes the values into the SQL text itself.
            Return SqlParams.Register(sql, _params)
        End Function
    End Class

End Namespace
