Namespace Global.InovarServices.API.Models

    ''' <summary>
    ''' Nome and Processo stay Nothing and 0 when no identity is found, since
    ''' DaListaAlunosTurmaDisciplinaSimples keeps such rows.
    ''' </summary>
    Public Class DTOAlunoMatriculaSimples
        Public Property IdAluno As Integer
        Public Property Nome As String
        Public Property NumeroOrdem As Integer
        Public Property Processo As Integer
        Public Property IdMatricula As Integer
    End Class

End Namespace
