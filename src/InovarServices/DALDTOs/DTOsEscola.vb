Namespace Global.InovarServices.DALDTOs

    Public Class DTOAlunoIdentSimples
        Public Property IdAluno As Integer
        Public Property Nome As String
        Public Property Processo As Integer
    End Class

    ''' <summary>
    ''' A student's enrolment in a regular class.
    ''' </summary>
    Public Class DTOAlunoDaTurmaEDisciplina
        ''' <summary>
        ''' Enrolment situations (Fk_SituacaoDaMatricula). An enrolment line may also be annulled
        ''' (situation 5).
        ''' </summary>
        Public Enum Situacao
            Activo = 1
            Transferido = 2
            Concluido_com_dados_na_Aplicação = 3
        End Enum

        Public Property PK_Aluno As Integer
        Public Property NomeAluno As String
        ''' <summary>
        ''' This is NumeroOrdemTurma, or 0 when it is null. The list is sorted by it first, then by
        ''' FK_Matricula.
        ''' </summary>
        Public Property Ordem As Integer
        Public Property Processo As Integer
        Public Property FK_Matricula As Integer
        ''' <summary>
        ''' Holds the raw situation number, so values outside Situacao pass through unchanged.
        ''' </summary>
        Public Property FK_Situacao As Integer
    End Class

    Public Class DTODisciplinaDaTurma
        Public Property Pk_Disciplina As Integer
        ''' <summary>
        ''' This is 0 when the matrix row has no option group. When comGrupoNoNome is set, the
        ''' name's group suffix is built from it.
        ''' </summary>
        Public Property Fk_GrupoOpcaoDisciplinar As Integer
        ''' <summary>
        ''' This is 0 when no CorrespondenciaTipoDisciplinasSecundario row matches, because that
        ''' join is a LEFT JOIN.
        ''' </summary>
        Public Property FK_TipoDisciplina As Integer
        Public Property NomeExtenso As String
        Public Property NomeReduzido As String
        Public Property Sigla As String
    End Class

    ''' <summary>
    ''' A student's class in a school year, with the application (subsystem) it belongs to.
    ''' </summary>
    Public Class DTOTurmaAluno
        Public Property IdAluno As Integer
        Public Property IdAno As Integer
        Public Property Ano As String
        Public Property IdTurma As Integer
        Public Property Turma As String
        Public Property IdAnoAluno As Integer
        Public Property AnoAluno As String
        Public Property NivelEnsino As String
        Public Property IdEscola As Integer
        ''' <summary>
        ''' Names the subsystem that holds IdTurma. TurmaRegularService.GetNomesTurmas takes it to
        ''' pick the connection through AbrirPorApp.
        ''' </summary>
        Public Property Aplicacao As InovarMais.Core.Shared.AppItem
        Public Property IdMatricula As Integer
    End Class

    Public Class DTOEncarregadoEducacao
        ''' <summary>
        ''' Starts as "" rather than Nothing, so string methods called on a value that was never set
        ''' do not fail.
        ''' </summary>
        Public Property Nome As String = ""
    End Class

    Public Class DTODadosEscola
        Public Property Nome As String = ""
        Public Property NomeOrgaoGestao As String = ""
    End Class

End Namespace
