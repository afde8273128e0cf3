Imports System.IO
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The tests' database: schema.sql re-applied before each test, and plain SQL to lay test rows.</summary>
Public Module TestDb

    Private ReadOnly Property ConnectionString As String
        Get
            Return Configuration.ConfigurationManager.ConnectionStrings("Ident").ConnectionString
        End Get
    End Property

    Public Sub Reset()
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
    End Sub

    ''' <summary>Runs SQL; parameters are given as name, value pairs (@name in the text).</summary>
    Public Function Exec(sql As String, ParamArray args As Object()) As Integer
        Return Run(sql, args, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>The first column of the first row, or Nothing.</summary>
    Public Function Scalar(sql As String, ParamArray args As Object()) As Object
        Dim r = Run(sql, args, Function(cmd) cmd.ExecuteScalar())
        Return If(r Is DBNull.Value, Nothing, r)
    End Function

    Private Function Run(Of T)(sql As String, args As Object(), action As Func(Of NpgsqlCommand, T)) As T
        Using cn As New NpgsqlConnection(ConnectionString)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For i = 0 To args.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(CStr(args(i)), If(args(i + 1), DBNull.Value))
                Next
                Return action(cmd)
            End Using
        End Using
    End Function

End Module
