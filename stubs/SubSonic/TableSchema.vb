' A small working stand-in for SubSonic, written from its callers: the table and column schema of the generated classes.
Imports System.Configuration
Imports Npgsql

Namespace SubSonic

    Public Class TableSchema

        ''' <summary>
        ''' A table of one provider (the name of its connection string). Its key is the column named Pk_….
        ''' </summary>
        Public Class Table
            Private ReadOnly _columns As New List(Of TableColumn)

            Public Sub New(provider As String, name As String, ParamArray columnNames As String())
                Me.Provider = provider
                Me.Name = name
                For Each c In columnNames
                    _columns.Add(New TableColumn(Me, c))
                Next
            End Sub

            Public ReadOnly Property Provider As String
            Public ReadOnly Property Name As String

            Default Public ReadOnly Property Item(columnName As String) As TableColumn
                Get
                    Return _columns.FirstOrDefault(Function(c) String.Equals(c.ColumnName, columnName, StringComparison.OrdinalIgnoreCase))
                End Get
            End Property

            Public ReadOnly Property PrimaryKey As TableColumn
                Get
                    Return _columns.FirstOrDefault(Function(c) c.ColumnName.StartsWith("Pk_", StringComparison.OrdinalIgnoreCase))
                End Get
            End Property

            Friend Function OpenConnection() As NpgsqlConnection
                Dim cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings(Provider).ConnectionString)
                cn.Open()
                Return cn
            End Function
        End Class

        Public Class TableColumn
            Friend Sub New(table As Table, columnName As String)
                Me.Table = table
                Me.ColumnName = columnName
            End Sub

            Public ReadOnly Property Table As Table
            Public ReadOnly Property ColumnName As String

            Friend ReadOnly Property QualifiedName As String
                Get
                    Return Table.Name & "." & ColumnName
                End Get
            End Property

            ''' <summary>The column as a grouped output column named aliasName.</summary>
            Public Function Group(aliasName As String) As Aggregate
                Return New Aggregate(Me, aliasName, Nothing)
            End Function

            ''' <summary>The column's highest value in each group, named aliasName.</summary>
            Public Function Max(aliasName As String) As Aggregate
                Return New Aggregate(Me, aliasName, "MAX")
            End Function
        End Class

    End Class

    ''' <summary>
    ''' An output column of a grouped query: the column itself (grouped on) or an aggregate function of it.
    ''' </summary>
    Public Class Aggregate
        Friend Sub New(column As TableSchema.TableColumn, aliasName As String, functionName As String)
            Me.Column = column
            Me.AliasName = aliasName
            Me.FunctionName = functionName
        End Sub

        Friend ReadOnly Property Column As TableSchema.TableColumn
        Friend ReadOnly Property AliasName As String
        Friend ReadOnly Property FunctionName As String
    End Class

End Namespace
