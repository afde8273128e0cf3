Imports Dapper
Imports InovarServices.API.Models
Imports InovarServices.DALDTOs

Namespace Global.InovarServices.EnsinoBasico

    ''' <summary>
    ''' A regular class's subjects and students.
    ''' </summary>
    Public Class TurmaServiceNovoLayout

        ''' <summary>
        ''' The subjects offered to the class, in curriculum order. With apenasComAlunos only those
        ''' with an enrolment line; with comGrupoNoNome the option group is appended to the name.
        ''' </summary>
        Public Function DaListaDeDisciplinasNaTurma(idTurma As Integer, apenasComAlunos As Boolean, comGrupoNoNome As Boolean) As List(Of DTODisciplinaDaTurma)
            Dim sql = "SELECT d.Pk_Disciplina, COALESCE(mc.Fk_GrupoOpcaoDisciplinar, 0) AS Fk_GrupoOpcaoDisciplinar, COALESCE(ct.Fk_TipoDisciplina, 0) AS FK_TipoDisciplina, " &
                "d.NomeExtenso, d.NomeReduzido, d.Sigla, MIN(mc.Ordem) AS Ordem FROM OfertaCurricular oc " &
                "JOIN MatrizCurricular mc ON mc.Pk_MatrizCurricular = oc.Fk_MatrizCurricular JOIN Disciplina d ON d.Pk_Disciplina = mc.Fk_Disciplina " &
                "LEFT JOIN CorrespondenciaTipoDisciplinasSecundario ct ON ct.Fk_MatrizCurricular = mc.Pk_MatrizCurricular WHERE oc.Fk_Turma = @idTurma"
            If apenasComAlunos Then sql &= " AND EXISTS (SELECT 1 FROM OfertaTurno ot JOIN LinhaMatricula lm ON lm.Fk_OfertaTurno = ot.Pk_OfertaTurno WHERE ot.Fk_OfertaCurricular = oc.Pk_OfertaCurricular)"
            sql &= " GROUP BY 1, 2, 3, 4, 5, 6 ORDER BY 7, 1"
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                Dim lista = cn.Query(Of DTODisciplinaDaTurma)(sql, New With {idTurma}).ToList()
                If comGrupoNoNome Then lista.ForEach(Sub(d) d.NomeExtenso &= UtilService.ConstroiGrupoOpcaoDisciplinar(d.Fk_GrupoOpcaoDisciplinar, False))
                Return lista
            End Using
        End Function

        ''' <summary>
        ''' The class's enrolments (those in the given situations, when given), in class order.
        ''' A student without an identity is left out.
        ''' </summary>
        Public Function DaListaAlunosTurma(idTurma As Integer, Optional situacoes As Integer() = Nothing) As List(Of DTOAlunoDaTurmaEDisciplina)
            Dim sql = "SELECT Fk_Aluno AS PK_Aluno, COALESCE(NumeroOrdemTurma, 0) AS Ordem, Pk_Matricula AS FK_Matricula, Fk_SituacaoDaMatricula AS FK_Situacao " &
                "FROM Matricula WHERE Fk_Turma = @idTurma"
            If situacoes IsNot Nothing Then sql &= " AND Fk_SituacaoDaMatricula = ANY(@situacoes)"
            Dim lista As List(Of DTOAlunoDaTurmaEDisciplina)
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                lista = cn.Query(Of DTOAlunoDaTurmaEDisciplina)(sql & " ORDER BY 2, 3", New With {idTurma, situacoes}).ToList()
            End Using
            Dim ident = UtilService.DaIdentAlunos(lista.Select(Function(a) a.PK_Aluno))
            lista.RemoveAll(Function(a) Not ident.ContainsKey(a.PK_Aluno))
            lista.ForEach(Sub(a)
                              a.NomeAluno = ident(a.PK_Aluno).Nome
                              a.Processo = ident(a.PK_Aluno).NumeroProcesso
                          End Sub)
            Return lista
        End Function

        ''' <summary>
        ''' The students of a class subject: enrolment lines of the subject (of the given option
        ''' group when above 0, of the given shift offers when any) that are not annulled
        ''' (situation 5), in class order. Regular subjects have no training component, so
        ''' idComponente does not filter.
        ''' </summary>
        Public Function DaListaAlunosTurmaDisciplinaSimples(pkTurma As Integer, pkDisciplina As Integer, idGrupo As Integer, idComponente As Integer, pksOfertaTurno As List(Of Integer)) As List(Of DTOAlunoMatriculaSimples)
            Dim sql = "SELECT DISTINCT m.Fk_Aluno AS IdAluno, COALESCE(m.NumeroOrdemTurma, 0) AS NumeroOrdem, m.Pk_Matricula AS IdMatricula FROM OfertaCurricular oc " &
                "JOIN MatrizCurricular mc ON mc.Pk_MatrizCurricular = oc.Fk_MatrizCurricular JOIN OfertaTurno ot ON ot.Fk_OfertaCurricular = oc.Pk_OfertaCurricular " &
                "JOIN LinhaMatricula lm ON lm.Fk_OfertaTurno = ot.Pk_OfertaTurno JOIN Matricula m ON m.Pk_Matricula = lm.Fk_Matricula " &
                "WHERE oc.Fk_Turma = @pkTurma AND mc.Fk_Disciplina = @pkDisciplina AND lm.Fk_SituacaoMatricula <> 5"
            If pksOfertaTurno IsNot Nothing AndAlso pksOfertaTurno.Any Then sql &= " AND ot.Pk_OfertaTurno = ANY(@ofertas)"
            If idGrupo > 0 Then sql &= " AND mc.Fk_GrupoOpcaoDisciplinar = @idGrupo"
            Dim lista As List(Of DTOAlunoMatriculaSimples)
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                lista = cn.Query(Of DTOAlunoMatriculaSimples)(sql & " ORDER BY 2, 3", New With {pkTurma, pkDisciplina, idGrupo, .ofertas = If(pksOfertaTurno, New List(Of Integer)).ToArray}).ToList()
            End Using
            Dim ident = UtilService.DaIdentAlunos(lista.Select(Function(a) a.IdAluno))
            For Each a In lista.Where(Function(x) ident.ContainsKey(x.IdAluno))
                a.Nome = ident(a.IdAluno).Nome
                a.Processo = ident(a.IdAluno).NumeroProcesso
            Next
            Return lista
        End Function

    End Class

    ''' <summary>
    ''' The pedagogical team's global synthesis of a regular enrolment, per period (and its
    ''' intercalar counterpart).
    ''' </summary>
    Public Class ProfessorService

        Public Sub GravaDadosEquipaPedagogica(pkMatricula As Integer, periodo As Integer, apreciacaoGlobal As String, medidasApoio As String, user As String, ip As String)
            Grava("EquipaPedagogicaSintese", pkMatricula, periodo, apreciacaoGlobal, medidasApoio)
        End Sub

        Public Sub GravaDadosEquipaPedagogicaIntercalar(pkMatricula As Integer, periodo As Integer, apreciacaoGlobal As String, medidasApoio As String, user As String)
            Grava("EquipaPedagogicaSintesesIntercalare", pkMatricula, periodo, apreciacaoGlobal, medidasApoio)
        End Sub

        ''' <summary>
        ''' Updates the enrolment's row of the period, or inserts it when there is none.
        ''' </summary>
        Private Shared Sub Grava(tabela As String, pkMatricula As Integer, periodo As Integer, apreciacaoGlobal As String, medidasApoio As String)
            Dim p = New With {pkMatricula, periodo, apreciacaoGlobal, medidasApoio}
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                If cn.Execute("UPDATE " & tabela & " SET ApreciacaoGlobal = @apreciacaoGlobal, MedidasApoio = @medidasApoio WHERE Fk_Matricula = @pkMatricula AND Periodo = @periodo", p) = 0 Then
                    cn.Execute("INSERT INTO " & tabela & " (Fk_Matricula, Periodo, ApreciacaoGlobal, MedidasApoio) VALUES (@pkMatricula, @periodo, @apreciacaoGlobal, @medidasApoio)", p)
                End If
            End Using
        End Sub

    End Class

End Namespace
