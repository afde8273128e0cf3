' A small working stand-in for SubSonic, written from its callers: the record of a generated table class (load by key, Save).
Imports Npgsql

Namespace SubSonic

    ''' <summary>
    ''' One row of a table, its values held by column name. Save inserts a new record (filling its key) or
    ''' updates the changed columns of a loaded one.
    ''' </summary>
    Public MustInherit Class RecordBase
        Private ReadOnly _schema As TableSchema.Table
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _dirty As New List(Of String)

        ''' <summary>Loads the row with that key; a key that matches no row leaves a new record.</summary>
        Protected Sub New(schema As TableSchema.Table, key As Object)
            _schema = schema
            _isNew = True
            Dim table = New [Select]().From(schema).Where(schema.PrimaryKey).IsEqualTo(key).ExecuteDataSet().Tables(0)
            If table.Rows.Count = 0 Then Return
            For Each c As DataColumn In table.Columns
                _values(c.ColumnName) = table.Rows(0)(c)
            Next
            _isNew = False
        End Sub

        Private _isNew As Boolean

        Protected Function GetColumnValue(Of T)(columnName As String) As T
            Dim value As Object = Nothing
            _values.TryGetValue(columnName, value)
            Return CType(ServiceStack.OrmLite.OrmMap.FromDbValue(value, GetType(T)), T)
        End Function

        Protected Sub SetColumnValue(columnName As String, value As Object)
            _values(columnName) = value
            If Not _dirty.Contains(columnName) Then _dirty.Add(columnName)
        End Sub

        ''' <summary>Saves the record; userName is written to the table's ModifiedBy column, where it has one.</summary>
        Public Sub Save(userName As String)
            If _schema("ModifiedBy") IsNot Nothing Then SetColumnValue("ModifiedBy", userName)
            Dim key = _schema.PrimaryKey
            Dim cols = _dirty.Where(Function(c) Not String.Equals(c, key.ColumnName, StringComparison.OrdinalIgnoreCase)).ToList()
            If Not _isNew AndAlso cols.Count = 0 Then Return

            Using cn = _schema.OpenConnection(), cmd As New NpgsqlCommand() With {.Connection = cn}
                For i = 0 To cols.Count - 1
                    cmd.Parameters.AddWithValue("p" & i, If(_values(cols(i)), DBNull.Value))
                Next
                Dim names = cols.Select(Function(c, i) "@p" & i).ToList()
                If _isNew Then
                    cmd.CommandText = If(cols.Count = 0,
                        String.Format("INSERT INTO {0} DEFAULT VALUES RETURNING {1}", _schema.Name, key.ColumnName),
                        String.Format("INSERT INTO {0} ({1}) VALUES ({2}) RETURNING {3}", _schema.Name, String.Join(", ", cols), String.Join(", ", names), key.ColumnName))
                    _values(key.ColumnName) = cmd.ExecuteScalar()
                    _isNew = False
                Else
                    cmd.CommandText = String.Format("UPDATE {0} SET {1} WHERE {2} = @key", _schema.Name,
                        String.Join(", ", cols.Select(Function(c, i) c & " = " & names(i))), key.ColumnName)
                    cmd.Parameters.AddWithValue("key", _values(key.ColumnName))
                    cmd.ExecuteNonQuery()
                End If
            End Using
            _dirty.Clear()
        End Sub
    End Class

End Namespace
