Imports System.Runtime.CompilerServices

Namespace Global.InovarMais.Core.Extensions.Collections

    ''' <summary>
    ''' Collection extensions.
    ''' </summary>
    Public Module CollectionExt

        ''' <summary>True when the collection is not Nothing and has at least one item.</summary>
        <Extension>
        Public Function HasItems(Of T)(source As IEnumerable(Of T)) As Boolean
            Return source IsNot Nothing AndAlso source.Any()
        End Function

        ''' <summary>The values joined by commas ({1, 2, 3} gives "1,2,3"), for SQL "in (...)" lists.</summary>
        <Extension>
        Public Function ToCsv(Of T)(source As IEnumerable(Of T)) As String
            If source Is Nothing Then Return ""
            Return String.Join(",", source)
        End Function

        ''' <summary>The distinct values that the selector gives, in order of first appearance.</summary>
        <Extension>
        Public Function Distinct(Of T, TKey)(source As IEnumerable(Of T), selector As Func(Of T, TKey)) As IEnumerable(Of TKey)
            Return source.Select(selector).Distinct()
        End Function

        ''' <summary>The value of the key, or valorDefault when the dictionary lacks it.</summary>
        <Extension>
        Public Function [Try](Of TKey, TValue)(dic As Dictionary(Of TKey, TValue), key As TKey, Optional valorDefault As TValue = Nothing) As TValue
            Dim valor As TValue = Nothing
            If dic IsNot Nothing AndAlso dic.TryGetValue(key, valor) Then Return valor
            Return valorDefault
        End Function

        ''' <summary>
        ''' True when the value equals one of the given values.
        ''' </summary>
        <Extension()>
        Public Function IsIn(Of T)(value As T, ParamArray valores As T()) As Boolean
            Return valores IsNot Nothing AndAlso valores.Contains(value)
        End Function

    End Module

End Namespace
