Imports System.Runtime.CompilerServices

Namespace Global.InovarMais.Core.Extensions.Collections

    Public Module IsInExtensions

        ''' <summary>
        ''' True when the value equals one of the given values.
        ''' </summary>
        <Extension()>
        Public Function IsIn(Of T)(value As T, ParamArray valores As T()) As Boolean
            Return valores IsNot Nothing AndAlso valores.Contains(value)
        End Function

    End Module

End Namespace
