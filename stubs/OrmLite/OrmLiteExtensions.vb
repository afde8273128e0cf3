' Small working stand-in for ServiceStack.OrmLite, written from the callers: the IDbConnection extension methods.
Imports System.Collections
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports Dapper

Namespace Global.ServiceStack.OrmLite

    ''' <summary>
    ''' Reads and writes of rows through Dapper on an open connection (a transaction opened with
    ''' OpenTransaction covers them). A class maps to the table of its name and its properties to that
    ''' table's columns, matched ignoring case; properties without a column are left out.
    ''' </summary>
    Public Module OrmLiteExtensions

        ''' <summary>
        ''' Appends ORDER BY "id" whenever the table has an id column, so Select, Where, GetById and
        ''' GetByIds return rows by ascending id, and FirstOrDefault takes the lowest id. The real
        ''' OrmLite adds no such order.
        ''' </summary>
        Private Function SelectSql(Of T)(db As IDbConnection, where As String) As String
            Dim sql = "SELECT * FROM " & OrmMap.TableOf(GetType(T))
            If where IsNot Nothing Then sql &= " WHERE " & where
            If OrmMap.Columns(db, GetType(T)).ContainsKey("id") Then sql &= " ORDER BY ""id"""
            Return sql
        End Function

        Private Function Run(Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean)), suffix As String) As List(Of T)
            Dim ps As New SqlParams()
            Dim where = If(predicate Is Nothing, Nothing, New SqlTranslator(ps, False).Predicate(predicate))
            Return OrmMap.ReadList(Of T)(db, SelectSql(Of T)(db, where) & suffix, ps.ToDynamic())
        End Function

        <Extension>
        Public Function [Select](Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As List(Of T)
            Return Run(db, predicate, "")
        End Function

        <Extension>
        Public Function [Select](Of T)(db As IDbConnection, expression As SqlExpressionVisitor(Of T)) As List(Of T)
            ' Likewise orders by "id" when the expression sets no order of its own, unlike the
            ' real OrmLite.
            Dim order = If(OrmMap.Columns(db, GetType(T)).ContainsKey("id"), """id""", Nothing)
            Return OrmMap.ReadList(Of T)(db, expression.BuildSql(order), expression.Params.ToDynamic())
        End Function

        <Extension>
        Public Function Where(Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As List(Of T)
            Return Run(db, predicate, "")
        End Function

        <Extension>
        Public Function FirstOrDefault(Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As T
            Return Run(db, predicate, " LIMIT 1").FirstOrDefault()
        End Function

        <Extension>
        Public Function Count(Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As Long
            Dim ps As New SqlParams()
            Dim sql = "SELECT COUNT(*) FROM " & OrmMap.TableOf(GetType(T)) & " WHERE " & New SqlTranslator(ps, False).Predicate(predicate)
            Return Convert.ToInt64(db.ExecuteScalar(sql, ps.ToDynamic()))
        End Function

        ''' <summary>The field of the first matching row (by id), or the default of TKey when none matches.</summary>
        <Extension>
        Public Function GetScalar(Of T, TKey)(db As IDbConnection, field As Expression(Of Func(Of T, TKey)), predicate As Expression(Of Func(Of T, Boolean))) As TKey
            Dim ps As New SqlParams()
            Dim tr As New SqlTranslator(ps, False)
            Dim sql = "SELECT " & tr.FieldsSql(field) & " FROM " & OrmMap.TableOf(GetType(T)) & " WHERE " & tr.Predicate(predicate)
            ' GetScalar also takes the first row by id, an order the real OrmLite does not add
            ' here.
            If OrmMap.Columns(db, GetType(T)).ContainsKey("id") Then sql &= " ORDER BY ""id"""
            Return OrmMap.ReadList(Of TKey)(db, sql & " LIMIT 1", ps.ToDynamic()).FirstOrDefault()
        End Function

        <Extension>
        Public Function GetById(Of T)(db As IDbConnection, id As Object) As T
            Dim ps As New SqlParams()
            Return OrmMap.ReadList(Of T)(db, SelectSql(Of T)(db, """id"" = " & ps.Add(id)), ps.ToDynamic()).FirstOrDefault()
        End Function

        <Extension>
        Public Function GetByIds(Of T)(db As IDbConnection, ids As IEnumerable) As List(Of T)
            Dim ps As New SqlParams()
            Dim cond = OrmMap.InList("""id""", If(ids, New Object() {}), ps)
            If cond = "FALSE" Then Return New List(Of T)
            Return OrmMap.ReadList(Of T)(db, SelectSql(Of T)(db, cond), ps.ToDynamic())
        End Function

        ''' <summary>Rows of a SQL text; params is an object of named values, else those built with the text.</summary>
        <Extension>
        Public Function SqlList(Of T)(db As IDbConnection, sql As String, Optional params As Object = Nothing) As List(Of T)
            Return OrmMap.ReadList(Of T)(db, sql, SqlParams.For(sql, params))
        End Function

        <Extension>
        Public Function SqlScalar(Of T)(db As IDbConnection, sql As String, Optional params As Object = Nothing) As T
            Dim v = OrmMap.FromDbValue(db.ExecuteScalar(sql, SqlParams.For(sql, params)), GetType(T))
            If v Is Nothing Then Return Nothing
            Return DirectCast(v, T)
        End Function

        ''' <summary>First column -> the values of the second column in the rows that have it.</summary>
        <Extension>
        Public Function Lookup(Of K, V)(db As IDbConnection, sql As String, Optional params As Object = Nothing) As Dictionary(Of K, List(Of V))
            Dim res As New Dictionary(Of K, List(Of V))
            Using r = db.ExecuteReader(sql, SqlParams.For(sql, params))
                While r.Read()
                    Dim key = DirectCast(OrmMap.FromDbValue(r.GetValue(0), GetType(K)), K)
                    Dim val = OrmMap.FromDbValue(r.GetValue(1), GetType(V))
                    If Not res.ContainsKey(key) Then res(key) = New List(Of V)
                    res(key).Add(If(val Is Nothing, Nothing, DirectCast(val, V)))
                End While
            End Using
            Return res
        End Function

        ''' <summary>Inserts the rows; a row whose Id is 0 gets the generated Id. Columns of Nothing values take their default.</summary>
        <Extension>
        Public Sub Insert(Of T)(db As IDbConnection, ParamArray rows As T())
            For Each row In rows
                InsertRow(db, row)
            Next
        End Sub

        Private Sub InsertRow(Of T)(db As IDbConnection, row As T)
            Dim tp = OrmMap.RowType(row)
            Dim idp = OrmMap.IdProp(tp)
            Dim newId = idp IsNot Nothing AndAlso OrmMap.IsNewId(idp.GetValue(row))
            Dim ps As New SqlParams()
            Dim cols As New List(Of String), vals As New List(Of String)
            For Each p In OrmMap.WriteProps(db, tp)
                If newId AndAlso p Is idp Then Continue For
                Dim v = p.GetValue(row)
                ' A value of Nothing is left to the column's default.
                If v Is Nothing Then Continue For
                cols.Add(OrmMap.Quote(p.Name))
                vals.Add(OrmMap.Placeholder(db, tp, p, ps, v))
            Next
            Dim sql = "INSERT INTO " & OrmMap.TableOf(tp) &
                If(cols.Count = 0, " DEFAULT VALUES", " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", vals) & ")")
            If newId AndAlso OrmMap.Columns(db, tp).ContainsKey(idp.Name) Then
                Dim id = db.ExecuteScalar(sql & " RETURNING " & OrmMap.Quote(idp.Name), ps.ToDynamic())
                idp.SetValue(row, OrmMap.FromDbValue(id, idp.PropertyType))
            Else
                db.Execute(sql, ps.ToDynamic())
            End If
        End Sub

        ''' <summary>Writes every column of the row with its Id; returns the number of rows changed.</summary>
        <Extension>
        Public Function Update(Of T)(db As IDbConnection, row As T) As Integer
            Dim tp = OrmMap.RowType(row)
            Dim idp = OrmMap.IdProp(tp)
            Dim ps As New SqlParams()
            Dim sets = OrmMap.WriteProps(db, tp).Where(Function(p) p IsNot idp).
                Select(Function(p) OrmMap.Quote(p.Name) & " = " & OrmMap.Placeholder(db, tp, p, ps, p.GetValue(row))).ToList()
            If sets.Count = 0 Then Return 0
            Dim sql = "UPDATE " & OrmMap.TableOf(tp) & " SET " & String.Join(", ", sets) &
                " WHERE " & OrmMap.Quote(idp.Name) & " = " & ps.Add(idp.GetValue(row))
            Return db.Execute(sql, ps.ToDynamic())
        End Function

        ''' <summary>Inserts the row when its Id is 0 or no row has its Id, else updates it. True when inserted.</summary>
        <Extension>
        Public Function Save(Of T)(db As IDbConnection, row As T) As Boolean
            Dim idp = OrmMap.IdProp(OrmMap.RowType(row))
            If idp IsNot Nothing AndAlso Not OrmMap.IsNewId(idp.GetValue(row)) AndAlso db.Update(row) > 0 Then Return False
            InsertRow(db, row)
            Return True
        End Function

        ''' <summary>Writes only the fields named by the lambda (x => new {x.A, x.B}) on the matching rows.</summary>
        <Extension>
        Public Function UpdateOnly(Of T, TKey)(db As IDbConnection, model As T, onlyFields As Expression(Of Func(Of T, TKey)), predicate As Expression(Of Func(Of T, Boolean))) As Integer
            Dim tp = GetType(T)
            Dim ps As New SqlParams()
            Dim cols = OrmMap.Columns(db, tp)
            Dim sets As New List(Of String)
            For Each name In SqlTranslator.FieldNames(onlyFields)
                Dim p = OrmMap.Props(tp).First(Function(x) x.Name = name)
                If cols.ContainsKey(p.Name) Then sets.Add(OrmMap.Quote(p.Name) & " = " & OrmMap.Placeholder(db, tp, p, ps, p.GetValue(model)))
            Next
            Dim sql = "UPDATE " & OrmMap.TableOf(tp) & " SET " & String.Join(", ", sets) & " WHERE " & New SqlTranslator(ps, False).Predicate(predicate)
            Return db.Execute(sql, ps.ToDynamic())
        End Function

        <Extension>
        Public Function Delete(Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As Integer
            Dim ps As New SqlParams()
            Dim sql = "DELETE FROM " & OrmMap.TableOf(GetType(T)) & " WHERE " & New SqlTranslator(ps, False).Predicate(predicate)
            Return db.Execute(sql, ps.ToDynamic())
        End Function

        ''' <summary>Deletes the row with the Id of the given one.</summary>
        <Extension>
        Public Function Delete(Of T)(db As IDbConnection, row As T) As Integer
            Dim tp = OrmMap.RowType(row)
            Return DeleteWhere(db, tp, """id"" = ", OrmMap.IdProp(tp).GetValue(row))
        End Function

        <Extension>
        Public Function DeleteByIdParam(Of T)(db As IDbConnection, id As Object) As Integer
            Return DeleteWhere(db, GetType(T), """id"" = ", id)
        End Function

        <Extension>
        Public Function DeleteByIds(Of T)(db As IDbConnection, ids As IEnumerable) As Integer
            Dim ps As New SqlParams()
            Dim cond = OrmMap.InList("""id""", ids, ps)
            If cond = "FALSE" Then Return 0
            Return db.Execute("DELETE FROM " & OrmMap.TableOf(GetType(T)) & " WHERE " & cond, ps.ToDynamic())
        End Function

        Private Function DeleteWhere(db As IDbConnection, tp As Type, cond As String, id As Object) As Integer
            Dim ps As New SqlParams()
            Return db.Execute("DELETE FROM " & OrmMap.TableOf(tp) & " WHERE " & cond & ps.Add(id), ps.ToDynamic())
        End Function

        <Extension>
        Public Function OpenTransaction(db As IDbConnection) As IDbTransaction
            Return db.BeginTransaction()
        End Function

        <Extension>
        Public Function CreateExpression(Of T)(db As IDbConnection) As SqlExpressionVisitor(Of T)
            Return New SqlExpressionVisitor(Of T)()
        End Function

    End Module

End Namespace
