' Small working stand-in for ServiceStack.OrmLite, written from the callers: table mapping, parameters and row materialisation.
Imports System.Collections
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Dapper
Imports Newtonsoft.Json

Namespace Global.ServiceStack.OrmLite

    ''' <summary>
    ''' The parameters of one SQL text. Names are unique in the process, so texts built apart can be
    ''' joined. A text handed out as a String (ToSql, ToSelectStatement) keeps its parameters here,
    ''' keyed by the String instance, until SqlList/SqlScalar/Lookup run it.
    ''' </summary>
    Friend NotInheritable Class SqlParams
        Private Shared _seq As Integer
        Private Shared ReadOnly Registered As New ConditionalWeakTable(Of String, SqlParams)
        Public ReadOnly Values As New Dictionary(Of String, Object)

        Public Function Add(value As Object) As String
            Dim name = "p" & Threading.Interlocked.Increment(_seq).ToString(CultureInfo.InvariantCulture)
            Values(name) = OrmMap.ToDbValue(value)
            Return "@" & name
        End Function

        Public Function ToDynamic() As DynamicParameters
            Dim p As New DynamicParameters()
            For Each kv In Values
                p.Add(kv.Key, If(kv.Value Is DBNull.Value, Nothing, kv.Value))
            Next
            Return p
        End Function

        Public Shared Function Register(sql As String, params As SqlParams) As String
            If params.Values.Count = 0 Then Return sql
            sql = String.Copy(sql)
            Registered.Add(sql, params)
            Return sql
        End Function

        ''' <summary>The caller's parameters, else those registered with the text, else none.</summary>
        Public Shared Function [For](sql As String, params As Object) As Object
            If params IsNot Nothing Then Return params
            Dim p As SqlParams = Nothing
            If sql IsNot Nothing AndAlso Registered.TryGetValue(sql, p) Then Return p.ToDynamic()
            Return Nothing
        End Function
    End Class

    ''' <summary>Class to table and property to column mapping, value conversion and reading.</summary>
    Friend Module OrmMap

        Private ReadOnly ColumnCache As New ConcurrentDictionary(Of String, Dictionary(Of String, String))
        Private ReadOnly PropCache As New ConcurrentDictionary(Of Type, PropertyInfo())

        Public Function Quote(name As String) As String
            Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
        End Function

        Public Function TableOf(t As Type) As String
            Return Quote(t.Name)
        End Function

        Public Function RowType(Of T)(row As T) As Type
            Dim tp = GetType(T)
            If (tp Is GetType(Object) OrElse tp.IsInterface OrElse tp.IsAbstract) AndAlso row IsNot Nothing Then tp = row.GetType()
            Return tp
        End Function

        ''' <summary>Public instance properties without index parameters, inherited ones included.</summary>
        Public Function Props(t As Type) As PropertyInfo()
            ' A property hidden by one of the same name in a derived class counts once, as the derived one.
            Return PropCache.GetOrAdd(t, Function(x) x.GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                                          Where(Function(p) p.GetIndexParameters().Length = 0).
                                          GroupBy(Function(p) p.Name, StringComparer.OrdinalIgnoreCase).
                                          Select(Function(g) g.OrderByDescending(Function(p) Depth(p.DeclaringType)).First()).ToArray())
        End Function

        Private Function Depth(t As Type) As Integer
            Dim n = 0
            While t IsNot Nothing
                n += 1
                t = t.BaseType
            End While
            Return n
        End Function

        Public Function IdProp(t As Type) As PropertyInfo
            Return Props(t).FirstOrDefault(Function(p) String.Equals(p.Name, "Id", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The table's real columns (lower-case name -> data type), read once per connection string and
        ''' table from the first schema of the search path that holds the table.
        ''' </summary>
        Public Function Columns(db As IDbConnection, t As Type) As Dictionary(Of String, String)
            Dim table = t.Name.ToLowerInvariant()
            Dim key = db.ConnectionString & "|" & table
            Dim cols As Dictionary(Of String, String) = Nothing
            If ColumnCache.TryGetValue(key, cols) Then Return cols
            Dim rows = db.Query("SELECT c.table_schema AS s, c.column_name AS c, c.data_type AS d, sp.ord AS o " &
                                "FROM information_schema.columns c JOIN unnest(current_schemas(false)) WITH ORDINALITY AS sp(name, ord) " &
                                "ON sp.name = c.table_schema WHERE c.table_name = @table ORDER BY sp.ord, c.ordinal_position",
                                New With {table}).Cast(Of IDictionary(Of String, Object)).ToList()
            If rows.Count = 0 Then Throw New InvalidOperationException("OrmLite: no table " & table & " on the connection's search path.")
            Dim firstSchema = rows(0)("s")
            cols = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each r In rows.Where(Function(x) Equals(x("s"), firstSchema))
                cols(CStr(r("c"))) = CStr(r("d"))
            Next
            ColumnCache(key) = cols
            Return cols
        End Function

        ''' <summary>Readable properties that have a column, for writing.</summary>
        Public Function WriteProps(db As IDbConnection, t As Type) As List(Of PropertyInfo)
            Dim cols = Columns(db, t)
            Return Props(t).Where(Function(p) p.CanRead AndAlso cols.ContainsKey(p.Name)).ToList()
        End Function

        ''' <summary>The placeholder of a value for a column, cast when the column holds JSON.</summary>
        Public Function Placeholder(db As IDbConnection, t As Type, p As PropertyInfo, ps As SqlParams, value As Object) As String
            Dim dataType = Columns(db, t)(p.Name)
            Dim ph = ps.Add(value)
            If dataType = "json" OrElse dataType = "jsonb" Then ph = "CAST(" & ph & " AS " & dataType & ")"
            Return ph
        End Function

        Public Function IsSimple(t As Type) As Boolean
            Dim u = If(Nullable.GetUnderlyingType(t), t)
            Return u.IsPrimitive OrElse u.IsEnum OrElse u Is GetType(String) OrElse u Is GetType(Decimal) OrElse
                u Is GetType(DateTime) OrElse u Is GetType(DateTimeOffset) OrElse u Is GetType(TimeSpan) OrElse
                u Is GetType(Guid) OrElse u Is GetType(Byte()) OrElse u Is GetType(Object) OrElse u Is GetType(DBNull)
        End Function

        ''' <summary>A value as it is sent: enums as numbers, complex objects as JSON text.</summary>
        Public Function ToDbValue(value As Object) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            Dim t = value.GetType()
            If t.IsEnum Then Return Convert.ChangeType(value, [Enum].GetUnderlyingType(t), CultureInfo.InvariantCulture)
            If TypeOf value Is Char Then Return value.ToString()
            If IsSimple(t) Then Return value
            Return JsonConvert.SerializeObject(value)
        End Function

        ''' <summary>A value read from the database as the given type.</summary>
        Public Function FromDbValue(value As Object, target As Type) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
            Dim t = If(Nullable.GetUnderlyingType(target), target)
            If t.IsInstanceOfType(value) Then Return value
            If t.IsEnum Then
                If TypeOf value Is String Then Return [Enum].Parse(t, CStr(value), True)
                Return [Enum].ToObject(t, Convert.ChangeType(value, [Enum].GetUnderlyingType(t), CultureInfo.InvariantCulture))
            End If
            If TypeOf value Is String AndAlso Not IsSimple(t) Then Return JsonConvert.DeserializeObject(CStr(value), t)
            If t Is GetType(DateTime) AndAlso TypeOf value Is DateTimeOffset Then Return DirectCast(value, DateTimeOffset).DateTime
            If t Is GetType(String) Then Return Convert.ToString(value, CultureInfo.InvariantCulture)
            Return Convert.ChangeType(value, t, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Runs a query through Dapper and builds the rows: a simple T from the first column, else one T
        ''' per row with each column set on the property of its name (ignoring case; the first column of a
        ''' name wins; columns without a property are skipped).
        ''' </summary>
        Public Function ReadList(Of T)(db As IDbConnection, sql As String, params As Object) As List(Of T)
            Dim result As New List(Of T)
            Dim tp = GetType(T)
            Using r = db.ExecuteReader(sql, params)
                If IsSimple(tp) Then
                    While r.Read()
                        Dim v = FromDbValue(r.GetValue(0), tp)
                        If v Is Nothing Then result.Add(Nothing) Else result.Add(DirectCast(v, T))
                    End While
                    Return result
                End If
                Dim byName = Props(tp).Where(Function(p) p.CanWrite).ToLookup(Function(p) p.Name, StringComparer.OrdinalIgnoreCase)
                Dim setters(r.FieldCount - 1) As PropertyInfo
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To r.FieldCount - 1
                    Dim name = r.GetName(i)
                    If seen.Add(name) Then setters(i) = byName(name).FirstOrDefault()
                Next
                While r.Read()
                    Dim row = DirectCast(If(tp.GetConstructor(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing) IsNot Nothing,
                                               Activator.CreateInstance(tp, True), Runtime.Serialization.FormatterServices.GetUninitializedObject(tp)), T)
                    For i = 0 To setters.Length - 1
                        If setters(i) Is Nothing Then Continue For
                        Dim v = FromDbValue(r.GetValue(i), setters(i).PropertyType)
                        If v IsNot Nothing Then setters(i).SetValue(row, v)
                    Next
                    result.Add(row)
                End While
            End Using
            Return result
        End Function

        Public Function IsNewId(id As Object) As Boolean
            If id Is Nothing Then Return True
            If TypeOf id Is String Then Return CStr(id).Length = 0
            Return Convert.ToInt64(id, CultureInfo.InvariantCulture) = 0
        End Function

        Public Function InList(col As String, values As IEnumerable, ps As SqlParams) As String
            Dim items As New List(Of String)
            For Each v In values
                items.Add(ps.Add(v))
            Next
            If items.Count = 0 Then Return "FALSE"
            Return col & " IN (" & String.Join(", ", items) & ")"
        End Function

    End Module

End Namespace
