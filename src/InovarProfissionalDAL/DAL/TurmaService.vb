Imports SubSonic
Imports InovarProfissionalDAL.DALDTOs

Namespace Global.InovarProfissionalDAL.DAL

    ''' <summary>
    ''' The students of a vocational class.
    ''' </summary>
    Public Class TurmaService

        ''' <summary>
        ''' One row per enrolment with a line on the class's offers that is not annulled (situation 5),
        ''' with the student's name and process number. A student without an identity is left out.
        ''' </summary>
        Public Function DaListaAlunosTurma(idTurma As Integer) As List(Of DTOAlunosDaDisciplinaDoProfessor)
            Dim lista = DB.Select(Matricula.Fk_AlunoColumn.Group("FK_Aluno"), Matricula.NumeroOrdemTurmaColumn.Group("NumOrdem"), Matricula.Pk_MatriculaColumn.Group("IDMatricula")) _
                .From(Matricula.Schema) _
                .InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn) _
                .InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn) _
                .InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn) _
                .Where(OfertaCurricular.Columns.Fk_Turma).IsEqualTo(idTurma) _
                .And(LinhaMatricula.Columns.Fk_SituacaoMatricula).IsNotEqualTo(5) _
                .ExecuteTypedList(Of DTOAlunosDaDisciplinaDoProfessor)()

            Dim ident = InovarServices.EnsinoBasico.UtilService.DaIdentAlunos(lista.Select(Function(a) a.FK_Aluno))
            lista.RemoveAll(Function(a) Not ident.ContainsKey(a.FK_Aluno))
            For Each a In lista
                a.NomeAluno = ident(a.FK_Aluno).Nome
                a.Processo = ident(a.FK_Aluno).NumeroProcesso
            Next
            Return lista
        End Function

    End Class

End Namespace
