Namespace Global.InovarProfissionalDAL.DALDTOs

    ''' <summary>
    ''' The members that DAL.TurmaService.DaListaAlunosTurma fills besides the student and enrolment.
    ''' </summary>
    Partial Public Class DTOAlunosDaDisciplinaDoProfessor
        Public Property NomeAluno As String
        Public Property NumOrdem As Integer
        Public Property Processo As Integer
    End Class

End Namespace
