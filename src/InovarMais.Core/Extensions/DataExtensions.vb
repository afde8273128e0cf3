Imports System.Runtime.CompilerServices

Namespace Global.InovarMais.Core.Extensions.Data

    Public Module DataExtensions

        ''' <summary>
        ''' The column's value, or the default when the column is absent or null.
        ''' </summary>
        <Extension>
        Public Function [Try](Of T)(dr As DataRow, coluna As String, valorDefault As T) As T
            If Not dr.Table.Columns.Contains(coluna) OrElse dr.IsNull(coluna) Then Return valorDefault
            Return CType(Convert.ChangeType(dr(coluna), GetType(T)), T)
        End Function

        ''' <summary>
        ''' The column's value as text, "" when the column is absent or null.
        ''' </summary>
        <Extension>
        Public Function [Try](dr As DataRow, coluna As String) As String
            Return dr.Try(coluna, "")
        End Function

        ''' <summary>
        ''' The distinct non-null values of an integer column, in order of first appearance.
        ''' </summary>
        <Extension>
        Public Function Distinct(dt As DataTable, coluna As String) As List(Of Integer)
            Return dt.ColumnAsList(Of Integer)(coluna).Distinct().ToList()
        End Function

        ''' <summary>
        ''' The non-null values of a column, one per row.
        ''' </summary>
        <Extension>
        Public Function ColumnAsList(Of T)(dt As DataTable, coluna As String) As List(Of T)
            Return (From r As DataRow In dt.Rows Where Not r.IsNull(coluna)
                    Select CType(Convert.ChangeType(r(coluna), GetType(T)), T)).ToList()
        End Function

    End Module

End Namespace
