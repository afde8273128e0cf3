Imports Dapper
Imports InovarServices.DALDTOs

Namespace Global.InovarServices.GLOBAL_

    ''' <summary>
    ''' Students' identities (ident.Aluno).
    ''' </summary>
    Public Class AlunoService

        ''' <summary>
        ''' Id, name and process number of the given students; unknown ids are left out.
        ''' </summary>
        Public Function GetIdentificacoesSimples(idsAlunos As IEnumerable(Of Integer)) As List(Of DTOAlunoIdentSimples)
            Return EnsinoBasico.UtilService.DaIdentAlunos(idsAlunos).Values.
                Select(Function(a) New DTOAlunoIdentSimples With {.IdAluno = a.Pk_Aluno, .Nome = a.Nome, .Processo = a.NumeroProcesso}).ToList()
        End Function

        ''' <summary>
        ''' (name, birth date); ("", Nothing) for an unknown student.
        ''' </summary>
        Public Function DaNomeEDataNascimentoAluno(idAluno As Integer) As Tuple(Of String, Date?)
            Using cn = EscolaDb.Abrir(EscolaDb.IDENT)
                Dim a = cn.QueryFirstOrDefault(Of NomeData)("SELECT Nome, DataNascimento FROM Aluno WHERE Pk_Aluno = @idAluno", New With {idAluno})
                If a Is Nothing Then Return Tuple.Create(Of String, Date?)("", Nothing)
                Return Tuple.Create(a.Nome, a.DataNascimento)
            End Using
        End Function

        Friend Class NomeData
            Public Property Nome As String
            Public Property DataNascimento As Date?
        End Class

    End Class

    ''' <summary>
    ''' Students' classes in a school year, read from both subsystems.
    ''' </summary>
    Public Class AlunoTurmaService

        Private Const CAMPOS As String = "SELECT m.Fk_Aluno AS IdAluno, t.Fk_Ano AS IdAno, a.Nome AS Ano, t.Pk_Turma AS IdTurma, t.Nome AS Turma, " &
            "t.Fk_Ano AS IdAnoAluno, a.Nome AS AnoAluno, a.NivelEnsino, t.Fk_Escola AS IdEscola, m.Pk_Matricula AS IdMatricula "

        ''' <summary>
        ''' Student id -> class of anoLetivo. A student enrolled more than once gets the latest
        ''' enrolment; one found in the regular subsystem is not looked up in the vocational one.
        ''' With apenasMatriculados only enrolments in an enrolled situation count (regular: the
        ''' enrolment's situation; vocational: an enrolment line in situation 1).
        ''' </summary>
        Public Shared Function GetTurmasAlunos(idsAlunos As IEnumerable(Of Integer), anoLetivo As Integer, apenasMatriculados As Boolean) As Dictionary(Of Integer, DTOTurmaAluno)
            Dim retorno As New Dictionary(Of Integer, DTOTurmaAluno)
            If idsAlunos Is Nothing OrElse Not idsAlunos.Any Then Return retorno
            Dim ids = idsAlunos.Distinct.ToArray

            Dim sqlRegular = CAMPOS & "FROM Matricula m JOIN Turma t ON t.Pk_Turma = m.Fk_Turma LEFT JOIN Ano a ON a.Pk_Ano = t.Fk_Ano " &
                "WHERE t.AnoLectivo = @anoLetivo AND m.Fk_Aluno = ANY(@ids)"
            If apenasMatriculados Then sqlRegular &= " AND m.Fk_SituacaoDaMatricula = ANY(@situacoes)"
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                For Each t In cn.Query(Of DTOTurmaAluno)(sqlRegular & " ORDER BY m.Pk_Matricula",
                                                        New With {anoLetivo, ids, .situacoes = (New UtilService).GetSituacoesMatriculado()})
                    t.Aplicacao = InovarMais.Core.Shared.AppItem.INTERNET
                    retorno(t.IdAluno) = t
                Next
            End Using

            Dim sqlProfissional = CAMPOS & "FROM Matricula m JOIN LinhaMatricula lm ON lm.Fk_Matricula = m.Pk_Matricula " &
                "JOIN OfertaTurno ot ON ot.Pk_OfertaTurno = lm.Fk_OfertaTurno JOIN OfertaCurricular oc ON oc.Pk_OfertaCurricular = ot.Fk_OfertaCurricular " &
                "JOIN Turma t ON t.Pk_Turma = oc.Fk_Turma LEFT JOIN Ano a ON a.Pk_Ano = t.Fk_Ano " &
                "WHERE t.AnoLectivo = @anoLetivo AND m.Fk_Aluno = ANY(@ids) AND lm.Fk_SituacaoMatricula <> 5"
            If apenasMatriculados Then sqlProfissional &= " AND lm.Fk_SituacaoMatricula = 1"
            Dim porAtribuir = ids.Where(Function(id) Not retorno.ContainsKey(id)).ToArray
            If Not porAtribuir.Any Then Return retorno
            Using cn = EscolaDb.Abrir(EscolaDb.PROFISSIONAL)
                For Each t In cn.Query(Of DTOTurmaAluno)(sqlProfissional & " ORDER BY m.Pk_Matricula", New With {anoLetivo, .ids = porAtribuir})
                    t.Aplicacao = InovarMais.Core.Shared.AppItem.Profissional
                    retorno(t.IdAluno) = t
                Next
            End Using
            Return retorno
        End Function

    End Class

    ''' <summary>
    ''' The school's data (ident.Escola).
    ''' </summary>
    Public Class EscolaService

        ''' <summary>
        ''' The school's name and the name of its head; empty texts for an unknown school.
        ''' </summary>
        Public Function TryGetDadosEscola(idEscola As Integer) As DTODadosEscola
            Using cn = EscolaDb.Abrir(EscolaDb.IDENT)
                Return If(cn.QueryFirstOrDefault(Of DTODadosEscola)("SELECT Nome, NomeOrgaoGestao FROM Escola WHERE Pk_Escola = @idEscola", New With {idEscola}),
                          New DTODadosEscola)
            End Using
        End Function

        Public Function GetNomeEscolaPeloPK(idEscola As Integer) As String
            Return If(TryGetDadosEscola(idEscola).Nome, "")
        End Function

    End Class

    Public Class MatriculaService

        ''' <summary>
        ''' The guardian of an enrolment of the given application; an empty name when unknown.
        ''' </summary>
        Public Function DaDadosEncarregadoEducacaoPelaMatricula(idMatricula As Integer, app As InovarMais.Core.Shared.AppItem) As DTOEncarregadoEducacao
            Using cn = EscolaDb.AbrirPorApp(app)
                Return If(cn.QueryFirstOrDefault(Of DTOEncarregadoEducacao)("SELECT NomeEncarregadoEducacao AS Nome FROM Matricula WHERE Pk_Matricula = @idMatricula", New With {idMatricula}),
                          New DTOEncarregadoEducacao)
            End Using
        End Function

    End Class

End Namespace
