' A small working stand-in for SubSonic, written from its callers: the query builder, run on PostgreSQL with parameters.
Imports System.Text
Imports Npgsql

Namespace SubSonic

    ''' <summary>
    ''' A SELECT built in place: each call adds to this query (the return values may be ignored). The From
    ''' table's provider gives the connection.
    ''' </summary>
    Public Class SqlQuery
        Private ReadOnly _columns As New List(Of TableSchema.TableColumn)
        Private ReadOnly _aggregates As New List(Of Aggregate)
        Private _from As TableSchema.Table
        Private ReadOnly _joins As New StringBuilder()
        Private ReadOnly _where As New StringBuilder()
        Private ReadOnly _orderBy As New List(Of String)
        Private ReadOnly _parameters As New List(Of Object)

        Protected Sub New(columns As IEnumerable(Of TableSchema.TableColumn), aggregates As IEnumerable(Of Aggregate))
            If columns IsNot Nothing Then _columns.AddRange(columns)
            If aggregates IsNot Nothing Then _aggregates.AddRange(aggregates)
        End Sub

        Public Function From(table As TableSchema.Table) As SqlQuery
            _from = table
            Return Me
        End Function

        ''' <summary>Joins the table of the first column, on its equality with the second.</summary>
        Public Function InnerJoin(joined As TableSchema.TableColumn, existing As TableSchema.TableColumn) As SqlQuery
            Return AddJoin("INNER JOIN", joined, existing)
        End Function

        Public Function LeftOuterJoin(joined As TableSchema.TableColumn, existing As TableSchema.TableColumn) As SqlQuery
            Return AddJoin("LEFT OUTER JOIN", joined, existing)
        End Function

        Private Function AddJoin(kind As String, joined As TableSchema.TableColumn, existing As TableSchema.TableColumn) As SqlQuery
            _joins.AppendFormat(" {0} {1} ON {2} = {3}", kind, joined.Table.Name, joined.QualifiedName, existing.QualifiedName)
            Return Me
        End Function

        Public Function Where(column As TableSchema.TableColumn) As Constraint
            Return New Constraint(Me, " AND ", column)
        End Function

        Public Function [And](column As TableSchema.TableColumn) As Constraint
            Return New Constraint(Me, " AND ", column)
        End Function

        Public Function [Or](column As TableSchema.TableColumn) As Constraint
            Return New Constraint(Me, " OR ", column)
        End Function

        ''' <summary>Opens a parenthesis joined by AND; CloseExpression closes it.</summary>
        Public Function AndExpression(column As TableSchema.TableColumn) As Constraint
            Return New Constraint(Me, " AND (", column)
        End Function

        Public Function CloseExpression() As SqlQuery
            _where.Append(")")
            Return Me
        End Function

        Public Function OrderAsc(ParamArray columns As TableSchema.TableColumn()) As SqlQuery
            _orderBy.AddRange(columns.Select(Function(c) c.QualifiedName & " ASC"))
            Return Me
        End Function

        Friend Sub AddCondition(connector As String, condition As String)
            ' The first condition of the query, or of a parenthesis, takes no AND/OR.
            If _where.Length = 0 OrElse _where.Chars(_where.Length - 1) = "("c Then
                connector = If(connector.EndsWith("("), "(", "")
            End If
            _where.Append(connector).Append(condition)
        End Sub

        Friend Function AddParameter(value As Object) As String
            _parameters.Add(value)
            Return "@p" & (_parameters.Count - 1)
        End Function

        Friend Function BuildSql() As String
            Dim output As New List(Of String)
            Dim groupBy As New List(Of String)
            For Each c In _columns
                output.Add(String.Format("{0} AS ""{1}""", c.QualifiedName, c.ColumnName))
            Next
            For Each a In _aggregates
                If a.FunctionName Is Nothing Then
                    output.Add(String.Format("{0} AS ""{1}""", a.Column.QualifiedName, a.AliasName))
                    groupBy.Add(a.Column.QualifiedName)
                Else
                    output.Add(String.Format("{0}({1}) AS ""{2}""", a.FunctionName, a.Column.QualifiedName, a.AliasName))
                End If
            Next
            If output.Count = 0 Then output.Add(_from.Name & ".*")

            Dim sql As New StringBuilder("SELECT ")
            sql.Append(String.Join(", ", output)).Append(" FROM ").Append(_from.Name).Append(_joins.ToString())
            If _where.Length > 0 Then sql.Append(" WHERE ").Append(_where.ToString())
            If _aggregates.Any AndAlso groupBy.Any Then sql.Append(" GROUP BY ").Append(String.Join(", ", groupBy))
            If _orderBy.Any Then sql.Append(" ORDER BY ").Append(String.Join(", ", _orderBy))
            Return sql.ToString()
        End Function

        Public Function ExecuteDataSet() As DataSet
            Dim ds As New DataSet()
            Using cn = _from.OpenConnection(), cmd As New NpgsqlCommand(BuildSql(), cn)
                For i = 0 To _parameters.Count - 1
                    cmd.Parameters.AddWithValue("p" & i, If(_parameters(i), DBNull.Value))
                Next
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
            Return ds
        End Function

        ''' <summary>One T per row, its properties filled from the columns of the same name (ignoring case).</summary>
        Public Function ExecuteTypedList(Of T As New)() As List(Of T)
            Dim ps As New Dictionary(Of String, Object)
            For i = 0 To _parameters.Count - 1
                ps("p" & i) = _parameters(i)
            Next
            Using cn = _from.OpenConnection()
                Return ServiceStack.OrmLite.OrmMap.ReadList(Of T)(cn, BuildSql(), ps)
            End Using
        End Function
    End Class

    Public Class [Select]
        Inherits SqlQuery

        Friend Sub New()
            MyBase.New(Nothing, Nothing)
        End Sub

        Public Sub New(ParamArray columns As TableSchema.TableColumn())
            MyBase.New(columns, Nothing)
        End Sub

        Public Sub New(ParamArray aggregates As Aggregate())
            MyBase.New(Nothing, aggregates)
        End Sub
    End Class

    ''' <summary>A condition on one column, waiting for its comparison; each comparison returns the query.</summary>
    Public Class Constraint
        Private ReadOnly _query As SqlQuery
        Private ReadOnly _connector As String
        Private ReadOnly _column As TableSchema.TableColumn

        Friend Sub New(query As SqlQuery, connector As String, column As TableSchema.TableColumn)
            _query = query
            _connector = connector
            _column = column
        End Sub

        ''' <summary>
        ''' This Constraint offers only IsEqualTo, IsNotEqualTo, IsGreaterThan and In. SubSonic's
        ''' Constraint also has IsLessThan, IsLessThanOrEqualTo, Like, IsNull, IsBetweenAnd and
        ''' others, and those are not available against this stub.
        ''' </summary>
        Public Function IsEqualTo(value As Object) As SqlQuery
            Return Compare("=", value)
        End Function

        Public Function IsNotEqualTo(value As Object) As SqlQuery
            Return Compare("<>", value)
        End Function

        Public Function IsGreaterThan(value As Object) As SqlQuery
            Return Compare(">", value)
        End Function

        Public Function [In](values As IEnumerable) As SqlQuery
            Dim names = values.Cast(Of Object).Select(Function(v) _query.AddParameter(v)).ToList()
            ' No value matches no row.
            _query.AddCondition(_connector, If(names.Any, _column.QualifiedName & " IN (" & String.Join(", ", names) & ")", "1 = 0"))
            Return _query
        End Function

        Private Function Compare(op As String, value As Object) As SqlQuery
            _query.AddCondition(_connector, _column.QualifiedName & " " & op & " " & _query.AddParameter(value))
            Return _query
        End Function
    End Class

End Namespace
