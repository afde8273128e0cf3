' Routes the DL54 lookups of subjects, students and classes to either the professional-training
' database (DALProfissional) or the regular-schooling database (DALRegular), based on an AppItem
' value. Public entry points compare app with AppItem.Profissional and hand off to a private
' _Profissional or _Regular method, or to an InovarServices.EnsinoBasico service. The private
' query methods build SubSonic selects that join the curricular-offer tables, then map each
' DataRow to a DL54 DTO, with Dr.Try giving 0 for missing ids. Every member is Shared and keeps no
' state between calls. GetIdsAlunosProfessorOuDT merges results from both databases, depending on
' which subsystems SubSistema reports.
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Web.Extensions
Imports InovarServices
Imports InovarServices.API.Models
Imports InovarServices.API.Turmas
Imports InovarServices.DALDTOs
Imports InovarDal.DALIDENT
Imports SubSonic
Imports DALRegular = InovarDal.DALENSINOBASICO
Imports DALProfissional = InovarProfissionalDAL.DAL

Public Class DL54_Service_PorAplicacao

#Region "GetDisciplinasProfessorActivoAnoLectivoActual"

    ''' <summary>
    ''' Any app value other than AppItem.Profissional, including values added later to the enum,
    ''' takes the regular-schooling path.
    ''' </summary>
    Public Shared Function GetDisciplinasProfessorActivo(ByVal app As AppItem, idProfessor As Integer, idTurma As Integer) As List(Of DL54_Disciplina)
        If app = AppItem.Profissional Then
            Return GetDisciplinasProfessorActivo_Profissional(idProfessor, idTurma)
        Else
            Return GetDisciplinasProfessorActivo_Regular(idProfessor, idTurma)
        End If
    End Function

    Private Shared Function GetDisciplinasProfessorActivo_Profissional(idProfessor As Integer, idTurma As Integer) As List(Of DL54_Disciplina)
        Dim retorno As New List(Of DL54_Disciplina)

        ' The join walks from the professor's shift assignment (ProfessorTurno) through
        ' OfertaTurno, OfertaCurricular and DistribuicaoCurricular to MatrizCurricular. It keeps
        ' only active assignments (Activo = 1) in the given class whose offer has a non-zero
        ' CargaHoraria. Because all three selected columns are grouped, a subject taught in
        ' several shifts gives one row per distinct subject/component/option-group combination.
        Dim Dt As DataTable = DALProfissional.DB.Select _
            (DALProfissional.MatrizCurricular.Fk_DisciplinaColumn.Group("IDDisciplina"), DALProfissional.MatrizCurricular.Fk_ComponenteFormacaoColumn.Group("IDComponenteFormacao"), DALProfissional.MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.Group("IDGrupoOpcaoDisciplinar")) _
            .From(DALProfissional.ProfessorTurno.Schema) _
            .InnerJoin(DALProfissional.OfertaTurno.Pk_OfertaTurnoColumn, DALProfissional.ProfessorTurno.Fk_OfertaTurnoColumn) _
            .InnerJoin(DALProfissional.OfertaCurricular.Pk_OfertaCurricularColumn, DALProfissional.OfertaTurno.Fk_OfertaCurricularColumn) _
            .InnerJoin(DALProfissional.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, DALProfissional.OfertaCurricular.Fk_DistribuicaoCurricularColumn) _
            .InnerJoin(DALProfissional.MatrizCurricular.Pk_MatrizCurricularColumn, DALProfissional.DistribuicaoCurricular.Fk_MatrizCurricularColumn) _
            .Where(DALProfissional.ProfessorTurno.Columns.Fk_Professor).IsEqualTo(idProfessor) _
            .And(DALProfissional.ProfessorTurno.Columns.Activo).IsEqualTo(1) _
            .And(DALProfissional.OfertaCurricular.Columns.Fk_Turma).IsEqualTo(idTurma) _
            .And(DALProfissional.OfertaCurricular.Columns.CargaHoraria).IsNotEqualTo(0) _
            .ExecuteDataSet.Tables(0)

        For Each Dr As DataRow In Dt.Rows
            ' The third constructor slot receives the training component id here, while the
            ' regular path puts the subject type id in the same slot. A NULL option group becomes
            ' 0.
            retorno.Add(New DL54_Disciplina(Dr.Try("IDDisciplina", 0), Dr.Try("IDGrupoOpcaoDisciplinar", 0), Dr.Try("IDComponenteFormacao", 0)))
        Next

        Return retorno
    End Function

    Private Shared Function GetDisciplinasProfessorActivo_Regular(pkProfessor As Integer, pkTurma As Integer) As List(Of DL54_Disciplina)
        Dim retorno As New List(Of DL54_Disciplina)

        ' Unlike the professional schema, OfertaCurricular here links straight to
        ' MatrizCurricular. The LEFT join keeps subjects that have no type correspondence, and
        ' their IDTipoDisciplina comes back NULL and is mapped to 0 below. A matrix row with
        ' several correspondences yields one row per type for the same subject. The activity test
        ' is Activo <> 0 rather than = 1 as in the professional query.
        Dim Dt As DataTable = DALRegular.DB.Select _
            (DALRegular.MatrizCurricular.Fk_DisciplinaColumn.Group("IDDisciplina"),
             DALRegular.MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.Group("IDGrupoOpcaoDisciplinar"),
             DALRegular.CorrespondenciaTipoDisciplinasSecundario.Fk_TipoDisciplinaColumn.Group("IDTipoDisciplina")) _
            .From(DALRegular.OfertaProfessor.Schema) _
            .InnerJoin(DALRegular.OfertaTurno.Pk_OfertaTurnoColumn, DALRegular.OfertaProfessor.Fk_OfertaTurnoColumn) _
            .InnerJoin(DALRegular.OfertaCurricular.Pk_OfertaCurricularColumn, DALRegular.OfertaTurno.Fk_OfertaCurricularColumn) _
            .InnerJoin(DALRegular.MatrizCurricular.Pk_MatrizCurricularColumn, DALRegular.OfertaCurricular.Fk_MatrizCurricularColumn) _
            .LeftOuterJoin(DALRegular.CorrespondenciaTipoDisciplinasSecundario.Fk_MatrizCurricularColumn, DALRegular.MatrizCurricular.Pk_MatrizCurricularColumn) _
            .Where(DALRegular.OfertaProfessor.Columns.Fk_Professor).IsEqualTo(pkProfessor) _
            .And(DALRegular.OfertaCurricular.Columns.Fk_Turma).IsEqualTo(pkTurma) _
            .And(DALRegular.OfertaProfessor.Columns.Activo).IsNotEqualTo(0) _
            .ExecuteDataSet().Tables(0)

        For Each Dr As DataRow In Dt.Rows
            retorno.Add(New DL54_Disciplina(Dr.Try("IDDisciplina", 0), Dr.Try("IDGrupoOpcaoDisciplinar", 0), Dr.Try("IDTipoDisciplina", 0)))
        Next

        Return retorno
    End Function

#End Region

#Region "GetDisciplinasTurma"

    ''' <summary>
    ''' The professional path returns early. The regular path relies on the class service and maps
    ''' its items, so both paths return the same DTO shape.
    ''' </summary>
    Public Shared Function GetDisciplinasTurma(ByVal app As AppItem, idTurma As Integer) As List(Of DL54_DisciplinaComNome)
        If app = AppItem.Profissional Then
            Return GetDisciplinasTurma_Profissional(idTurma)
        End If

        Dim service As New InovarServices.EnsinoBasico.TurmaServiceNovoLayout
        Dim lista = service.DaListaDeDisciplinasNaTurma(idTurma, False, False)

        ' FK_TipoDisciplina fills the slot that GetDisciplinasTurma_Profissional fills with the
        ' training component id. Both NomeReduzido and Sigla are kept.
        Return lista.Select(Function(x) New DL54_DisciplinaComNome(x.Pk_Disciplina, x.Fk_GrupoOpcaoDisciplinar, x.FK_TipoDisciplina, x.NomeExtenso, x.NomeReduzido, x.Sigla)).ToList()
    End Function

    Private Shared Function GetDisciplinasTurma_Profissional(IDTurma As Integer) As List(Of DL54_DisciplinaComNome)
        Dim retorno As New List(Of DL54_DisciplinaComNome)
        ' The inner join on OfertaTurno drops curricular offers that have no shift, and grouping
        ' merges offers that have several shifts into one row. Only offers with CargaHoraria > 0
        ' are kept. Rows come out in OfertaCurricular.Ordem order, which sets the order of the
        ' returned list.
        Dim ds As DataSet = _
           DALProfissional.DB.Select _
           (DALProfissional.Disciplina.Pk_DisciplinaColumn.Group("IDDisciplina"),
            DALProfissional.Disciplina.NomeExtensoColumn.Group("Nome"), DALProfissional.OfertaCurricular.OrdemColumn.Group("Ordem"), DALProfissional.Disciplina.SiglaColumn.Group("NomeAbreviado"),
            DALProfissional.MatrizCurricular.Fk_ComponenteFormacaoColumn.Group("IDComponenteFormacao"),
            DALProfissional.MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.Group("IDGrupoOpcaoDisciplinar")) _
           .From(DALProfissional.OfertaCurricular.Schema) _
           .InnerJoin(DALProfissional.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, DALProfissional.OfertaCurricular.Fk_DistribuicaoCurricularColumn) _
           .InnerJoin(DALProfissional.MatrizCurricular.Pk_MatrizCurricularColumn, DALProfissional.DistribuicaoCurricular.Fk_MatrizCurricularColumn) _
           .InnerJoin(DALProfissional.Disciplina.Pk_DisciplinaColumn, DALProfissional.MatrizCurricular.Fk_DisciplinaColumn) _
           .InnerJoin(DALProfissional.OfertaTurno.Fk_OfertaCurricularColumn, DALProfissional.OfertaCurricular.Pk_OfertaCurricularColumn) _
           .Where(DALProfissional.OfertaCurricular.Columns.Fk_Turma).IsEqualTo(IDTurma) _
           .And(DALProfissional.OfertaCurricular.Columns.CargaHoraria).IsGreaterThan(0) _
           .OrderAsc(DALProfissional.OfertaCurricular.Columns.Ordem) _
           .ExecuteDataSet()

        Dim idComponente As Integer
        Dim grupoOpcao As String
        Dim nome As String
        For Each Dr As DataRow In ds.Tables(0).Rows

            ' Both values are reset on each row, so a suffix or component from the previous row
            ' never carries over.
            idComponente = 0
            grupoOpcao = ""

            ' A component id of 14 together with a non-null option group adds the " - F. Técnica"
            ' suffix. For example, Nome "Matemática" with component 14 and group 3 becomes
            ' "Matemática - F. Técnica". With component 14 and a NULL group, the name stays
            ' unchanged. A NULL component leaves idComponente at 0.
            If Dr("IDComponenteFormacao") IsNot DBNull.Value Then

                If (CInt(Dr("IDComponenteFormacao")) = 14) And (Dr("IDGrupoOpcaoDisciplinar") IsNot DBNull.Value) Then
                    grupoOpcao = "F. Técnica"
                End If

                idComponente = CInt(Dr("IDComponenteFormacao"))

            End If

            nome = CStr(Dr("Nome"))
            If grupoOpcao <> "" Then
                nome = nome & " - " & grupoOpcao
            End If

            ' The professional Disciplina query selects only a Sigla, so the same value is passed
            ' as both the reduced name and the sigla.
            Dim sigla As String = Dr.Try("NomeAbreviado")

            retorno.Add(New DL54_DisciplinaComNome(Dr.Try("IDDisciplina", 0), Dr.Try("IDGrupoOpcaoDisciplinar", 0), idComponente, nome, sigla, sigla))
        Next

        Return retorno
    End Function

#End Region

#Region "GetAlunosTurma"

    ''' <summary>
    ''' Both branches sort by student name before mapping, but they read different source fields:
    ''' FK_Aluno, NumOrdem and IDMatricula on the professional side, against PK_Aluno, Ordem and
    ''' FK_Matricula on the regular side. Only the regular call is limited to the situations
    ''' returned by GetSituacoesMatriculado.
    ''' </summary>
    Public Shared Function GetAlunosTurma(app As AppItem, idTurma As Integer) As List(Of DTOAlunoMatriculaSimples)
        If app = AppItem.Profissional Then

            Dim lst = (New DALProfissional.TurmaService()).DaListaAlunosTurma(idTurma).OrderBy(Function(x) x.NomeAluno)

            Return lst.Select(Function(a) New DTOAlunoMatriculaSimples() With {.IdAluno = a.FK_Aluno, .Nome = a.NomeAluno,
                        .NumeroOrdem = a.NumOrdem, .Processo = a.Processo, .IdMatricula = a.IDMatricula}).ToList


        Else

            Dim lst = (New EnsinoBasico.TurmaServiceNovoLayout()).DaListaAlunosTurma(idTurma, (New GLOBAL_.UtilService).GetSituacoesMatriculado()).OrderBy(Function(x) x.NomeAluno)

            Return lst.Select(Function(a) New DTOAlunoMatriculaSimples() With {.IdAluno = a.PK_Aluno, .Nome = a.NomeAluno,
                       .NumeroOrdem = a.Ordem, .Processo = a.Processo, .IdMatricula = a.FK_Matricula}).ToList
        End If

    End Function

#End Region

#Region "GetAlunosTurmaDisciplina"

    ''' <summary>
    ''' Every filter argument, including pksOfertaTurno, reaches the chosen implementation
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetAlunosTurmaDisciplina(app As AppItem, pkTurma As Integer, pkDisciplina As Integer, idGrupo As Integer, idComponente As Integer, pksOfertaTurno As List(Of Integer)) As List(Of DTOAlunoMatriculaSimples)
        If app = AppItem.Profissional Then
            Return GetAlunosTurmaDisciplina_Profissional(pkTurma, pkDisciplina, idGrupo, idComponente, pksOfertaTurno)
        Else
            Dim srv As New EnsinoBasico.TurmaServiceNovoLayout
            Return srv.DaListaAlunosTurmaDisciplinaSimples(pkTurma, pkDisciplina, idGrupo, idComponente, pksOfertaTurno)
        End If
    End Function

    Private Shared Function GetAlunosTurmaDisciplina_Profissional(pkTurma As Integer, pkDisciplina As Integer, idGrupo As Integer, idComponente As Integer, pksOfertaTurno As List(Of Integer)) As List(Of DTOAlunoMatriculaSimples)
        Dim retorno As List(Of DTOAlunoMatriculaSimples) = New List(Of DTOAlunoMatriculaSimples)

        ' The query walks from the class's curricular offers down through shifts and enrolment
        ' lines to the enrolment itself. It excludes enrolment lines whose situation is 5. The
        ' component is always filtered by equality, so idComponente = 0 matches only rows stored
        ' with 0, never rows where the component is NULL.
        Dim query = DALProfissional.DB.Select _
            (DALProfissional.Matricula.Fk_AlunoColumn.Group("Fk_Aluno"), DALProfissional.Matricula.NumeroOrdemTurmaColumn.Group("NumeroOrdemTurma"), DALProfissional.Matricula.Pk_MatriculaColumn.Group("Pk_Matricula")) _
            .From(DALProfissional.OfertaCurricular.Schema) _
            .InnerJoin(DALProfissional.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, DALProfissional.OfertaCurricular.Fk_DistribuicaoCurricularColumn) _
            .InnerJoin(DALProfissional.MatrizCurricular.Pk_MatrizCurricularColumn, DALProfissional.DistribuicaoCurricular.Fk_MatrizCurricularColumn) _
            .InnerJoin(DALProfissional.OfertaTurno.Fk_OfertaCurricularColumn, DALProfissional.OfertaCurricular.Pk_OfertaCurricularColumn) _
            .InnerJoin(DALProfissional.LinhaMatricula.Fk_OfertaTurnoColumn, DALProfissional.OfertaTurno.Pk_OfertaTurnoColumn) _
            .InnerJoin(DALProfissional.Matricula.Pk_MatriculaColumn, DALProfissional.LinhaMatricula.Fk_MatriculaColumn) _
            .Where(DALProfissional.OfertaCurricular.Columns.Fk_Turma).IsEqualTo(pkTurma) _
            .And(DALProfissional.MatrizCurricular.Columns.Fk_Disciplina).IsEqualTo(pkDisciplina) _
            .And(DALProfissional.MatrizCurricular.Columns.Fk_ComponenteFormacao).IsEqualTo(idComponente) _
            .And(DALProfissional.LinhaMatricula.Columns.Fk_SituacaoMatricula).IsNotEqualTo(5)

        'Só vamos filtrar pelas turmas se não tivermos a informação a null...
        If pksOfertaTurno.HasItems Then
            ' When the list has no items, no shift restriction is added, and students from every
            ' shift of the subject are returned.
            query.And(DALProfissional.OfertaTurno.Columns.Pk_OfertaTurno).In(pksOfertaTurno)
        End If

        ' An idGrupo of 0 or below means no option-group filter.
        If idGrupo > 0 Then
            query.And(DALProfissional.MatrizCurricular.Columns.Fk_GrupoOpcaoDisciplinar).IsEqualTo(idGrupo)
        End If

        Dim dtProfissional = query.ExecuteDataSet.Tables(0)

        ' Returning here skips the identity lookup when the query finds no students.
        If dtProfissional.Rows.Count = 0 Then
            Return retorno
        End If

        ' Names and process numbers come from one batched lookup keyed by student id over the
        ' distinct Fk_Aluno values, not from a join in the query above.
        Dim IdentAlunos = EnsinoBasico.UtilService.DaIdentAlunos(dtProfissional.Distinct("Fk_Aluno"))

        Dim IdAluno As Integer
        Dim IdMatricula As Integer
        Dim numeroOrdem As Integer
        Dim IdentAluno As IdentAluno
        ' Each grouped row becomes one DTO, so a student with two enrolments in the class appears
        ' twice. The list keeps the query's row order and is not sorted by name, unlike
        ' GetAlunosTurma.
        For Each Dr As DataRow In dtProfissional.Rows


            IdMatricula = Dr.Try("PK_Matricula", 0)
            IdAluno = Dr.Try("Fk_Aluno", 0)
            IdentAluno = IdentAlunos(IdAluno)

            numeroOrdem = Dr.Try("NumeroOrdemTurma", 0)

            retorno.Add(New DTOAlunoMatriculaSimples() With {.IdAluno = IdAluno, .Nome = IdentAluno.Nome, .Processo = IdentAluno.NumeroProcesso, .NumeroOrdem = numeroOrdem, .IdMatricula = IdMatricula})
        Next

        Return retorno
    End Function

#End Region

#Region "GetIdsAlunosProfessorOuDT"

    '''<summary>
    ''' Vai buscar os ids dos alunos das turmas leccionadas pelo professor
    '''</summary>
    Friend Shared Function GetIdsAlunosProfessorOuDT(idProfessor As Integer, anoLetivo As Integer) As List(Of Integer)
        ' Ids from the regular and professional databases are collected into one list and made
        ' distinct at the end. A subsystem that SubSistema does not report is not queried.
        Dim lstPkAlunos As New List(Of Integer)

        If SubSistema.TemRegular() Then

            Dim SituacoesMatriculado As Integer() = (New GLOBAL_.UtilService).GetSituacoesMatriculado()
            ' AndExpression … CloseExpression wraps the professor-or-class-director test in
            ' parentheses. The year and situation filters therefore apply to both alternatives,
            ' rather than the Or escaping them. Enrolments must be in a matriculated situation,
            ' and their lines must not be in situation 5.
            Dim alunosRegular As List(Of Integer) = _
                DALRegular.DB.Select(DALRegular.Matricula.Fk_AlunoColumn.Group("IdAluno")) _
               .From(DALRegular.Matricula.Schema) _
               .InnerJoin(DALRegular.Turma.Pk_TurmaColumn, DALRegular.Matricula.Fk_TurmaColumn) _
               .InnerJoin(DALRegular.LinhaMatricula.Fk_MatriculaColumn, DALRegular.Matricula.Pk_MatriculaColumn) _
               .InnerJoin(DALRegular.OfertaTurno.Pk_OfertaTurnoColumn, DALRegular.LinhaMatricula.Fk_OfertaTurnoColumn) _
               .InnerJoin(DALRegular.OfertaProfessor.Fk_OfertaTurnoColumn, DALRegular.OfertaTurno.Pk_OfertaTurnoColumn) _
               .Where(DALRegular.Turma.Columns.AnoLectivo).IsEqualTo(anoLetivo) _
               .And(DALRegular.Matricula.Columns.Fk_SituacaoDaMatricula).In(SituacoesMatriculado) _
               .And(DALRegular.LinhaMatricula.Columns.Fk_SituacaoMatricula).IsNotEqualTo(5) _
               .AndExpression(DALRegular.OfertaProfessor.Columns.Fk_Professor).IsEqualTo(idProfessor) _
               .Or(DALRegular.Turma.Columns.Fk_ProfessorDirectorTurma).IsEqualTo(idProfessor) _
               .CloseExpression() _
               .ExecuteDataSet.Tables(0).ColumnAsList(Of Integer)("IdAluno")
            lstPkAlunos.AddRange(alunosRegular)

        End If

        If SubSistema.TemProfissional(False) Then
            ' On the professional side the class is reached through OfertaCurricular, and only
            ' enrolment lines in situation 1 count. No filter is applied to the enrolment-level
            ' situation.
            Dim alunosProfissional As List(Of Integer) = _
               DALProfissional.DB.Select(DALProfissional.Matricula.Fk_AlunoColumn.Group("IdAluno")) _
               .From(DALProfissional.Matricula.Schema) _
               .InnerJoin(DALProfissional.LinhaMatricula.Fk_MatriculaColumn, DALProfissional.Matricula.Pk_MatriculaColumn) _
               .InnerJoin(DALProfissional.OfertaTurno.Pk_OfertaTurnoColumn, DALProfissional.LinhaMatricula.Fk_OfertaTurnoColumn) _
               .InnerJoin(DALProfissional.OfertaCurricular.Pk_OfertaCurricularColumn, DALProfissional.OfertaTurno.Fk_OfertaCurricularColumn) _
               .InnerJoin(DALProfissional.Turma.Pk_TurmaColumn, DALProfissional.OfertaCurricular.Fk_TurmaColumn) _
               .InnerJoin(DALProfissional.ProfessorTurno.Fk_OfertaTurnoColumn, DALProfissional.OfertaTurno.Pk_OfertaTurnoColumn) _
               .Where(DALProfissional.Turma.Columns.AnoLectivo).IsEqualTo(anoLetivo) _
               .And(DALProfissional.LinhaMatricula.Columns.Fk_SituacaoMatricula).IsEqualTo(1) _
               .AndExpression(DALProfissional.ProfessorTurno.Columns.Fk_Professor).IsEqualTo(idProfessor) _
               .Or(DALProfissional.Turma.Columns.Fk_ProfessorDirectorTurma).IsEqualTo(idProfessor) _
               .CloseExpression() _
               .ExecuteDataSet.Tables(0).ColumnAsList(Of Integer)("IdAluno")
            lstPkAlunos.AddRange(alunosProfissional)
        End If

        ' Grouping already removes duplicates within each query. Distinct removes the ids found in
        ' both databases, so id 42 returned by both ends up once. An empty list is returned as it
        ' is.
        If lstPkAlunos.Count > 0 Then
            Return lstPkAlunos.Distinct().ToList
        End If
        Return lstPkAlunos
    End Function

#End Region

#Region "GetDisciplinasAlunoMatriculado"

    ''' <summary>
    ''' Defaults to respecting the enrolment situation, with no subject filter.
    ''' </summary>
    Public Shared Function GetDisciplinasAlunoMatriculado(app As AppItem, idMatricula As Integer) As List(Of DL54_DisciplinaComNome)
        Return GetDisciplinasAlunoMatriculado(app, idMatricula, False, Nothing)
    End Function

    Public Shared Function GetDisciplinasAlunoMatriculado(app As AppItem, idMatricula As Integer, ignorarSituacaoMatricula As Boolean) As List(Of DL54_DisciplinaComNome)
        Return GetDisciplinasAlunoMatriculado(app, idMatricula, ignorarSituacaoMatricula, Nothing)
    End Function

    ''' <summary>
    ''' When the professional subsystem is absent, an empty list is returned without touching that
    ''' database. ignorarSituacaoMatricula only affects the regular path.
    ''' </summary>
    Private Shared Function GetDisciplinasAlunoMatriculado(app As AppItem, idMatricula As Integer, ignorarSituacaoMatricula As Boolean, idsDisciplina As List(Of Integer)) As List(Of DL54_DisciplinaComNome)
        If app = AppItem.Profissional Then
            If SubSistema.TemProfissional(False) Then
                Return GetDisciplinasAlunoMatriculado_Profissional(idMatricula, idsDisciplina)
            Else
                Return New List(Of DL54_DisciplinaComNome)
            End If
        Else
            Return GetDisciplinasAlunoMatriculado_Regular(idMatricula, ignorarSituacaoMatricula, idsDisciplina)
        End If
    End Function

    Private Shared Function GetDisciplinasAlunoMatriculado_Regular(idMatricula As Integer, ignorarSituacaoMatricula As Boolean, Optional idsDisciplina As List(Of Integer) = Nothing) As List(Of DL54_DisciplinaComNome)
        Dim retorno As List(Of DL54_DisciplinaComNome) = New List(Of DL54_DisciplinaComNome)
        Dim SituacoesMatriculado As Integer() = (New GLOBAL_.UtilService).GetSituacoesMatriculado()

        ' The Max aggregate on DataSituacao forces grouping, so several enrolment lines for the
        ' same subject, group and type collapse into one row. The LEFT join keeps subjects without
        ' a type correspondence, and their Fk_TipoDisciplina is read as 0.
        Dim query = DALRegular.DB.Select _
            (DALRegular.MatrizCurricular.Fk_DisciplinaColumn.Group("Fk_Disciplina"), _
            DALRegular.MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.Group("Fk_GrupoOpcaoDisciplinar"), _
            DALRegular.LinhaMatricula.DataSituacaoColumn.Max("DataSituacao"), _
            DALRegular.Disciplina.NomeExtensoColumn.Group("NomeExtenso"), _
            DALRegular.Disciplina.NomeReduzidoColumn.Group("NomeReduzido"), _
            DALRegular.Disciplina.SiglaColumn.Group("Sigla"), _
            DALRegular.CorrespondenciaTipoDisciplinasSecundario.Fk_TipoDisciplinaColumn.Group("Fk_TipoDisciplina"), _
            DALRegular.MatrizCurricular.OrdemColumn.Group("Ordem")) _
            .From(DALRegular.LinhaMatricula.Schema) _
            .InnerJoin(DALRegular.Matricula.Pk_MatriculaColumn, DALRegular.LinhaMatricula.Fk_MatriculaColumn) _
            .InnerJoin(DALRegular.OfertaTurno.Pk_OfertaTurnoColumn, DALRegular.LinhaMatricula.Fk_OfertaTurnoColumn) _
            .InnerJoin(DALRegular.OfertaCurricular.Pk_OfertaCurricularColumn, DALRegular.OfertaTurno.Fk_OfertaCurricularColumn) _
            .InnerJoin(DALRegular.MatrizCurricular.Pk_MatrizCurricularColumn, DALRegular.OfertaCurricular.Fk_MatrizCurricularColumn) _
            .InnerJoin(DALRegular.Disciplina.Pk_DisciplinaColumn, DALRegular.MatrizCurricular.Fk_DisciplinaColumn) _
            .LeftOuterJoin(DALRegular.CorrespondenciaTipoDisciplinasSecundario.Fk_MatrizCurricularColumn, DALRegular.MatrizCurricular.Pk_MatrizCurricularColumn) _
            .Where(DALRegular.LinhaMatricula.Columns.Fk_Matricula).IsEqualTo(idMatricula)

        ' Ignoring the situation drops only the enrolment-level filter. The line-level filter
        ' added a few steps later still limits LinhaMatricula to the same matriculated situations.
        If (ignorarSituacaoMatricula = False) Then
            query.And(DALRegular.Matricula.Columns.Fk_SituacaoDaMatricula).In(SituacoesMatriculado)
        End If

        ' A null or empty list means no restriction by subject.
        If idsDisciplina IsNot Nothing AndAlso idsDisciplina.Any Then
            query.And(DALRegular.MatrizCurricular.Columns.Fk_Disciplina).In(idsDisciplina)
        End If

        query.And(DALRegular.LinhaMatricula.Columns.Fk_SituacaoMatricula).In(SituacoesMatriculado)

        query.OrderAsc(DALRegular.MatrizCurricular.Columns.Ordem)

        Dim dt As DataTable = query.ExecuteDataSet.Tables(0)
        Dim gr As Integer
        Dim tmp As DL54_DisciplinaComNome
        Dim nome As String

        For Each dr As DataRow In dt.Rows
            gr = dr.Try("Fk_GrupoOpcaoDisciplinar", 0)
            ' The display name is NomeExtenso followed by whatever ConstroiGrupoOpcaoDisciplinar
            ' returns for the option group, with 0 passed when the row has none.
            nome = dr.Try("NomeExtenso") & EnsinoBasico.UtilService.ConstroiGrupoOpcaoDisciplinar(gr, False)
            tmp = New DL54_DisciplinaComNome(dr.Try("Fk_Disciplina", 0), gr, dr.Try("Fk_TipoDisciplina", 0), nome, dr.Try("NomeReduzido"), dr.Try("Sigla"))
            retorno.Add(tmp)
        Next

        Return retorno
    End Function

    Private Shared Function GetDisciplinasAlunoMatriculado_Profissional(idMatricula As Integer, Optional idsDisciplina As List(Of Integer) = Nothing) As List(Of DL54_DisciplinaComNome)
        Dim retorno As List(Of DL54_DisciplinaComNome) = New List(Of DL54_DisciplinaComNome)

        ' The join path mirrors GetAlunosTurmaDisciplina_Profissional, but it filters by one
        ' enrolment instead of by class. Only offers with a positive CargaHoraria are kept.
        Dim query = DALProfissional.DB.Select _
              (DALProfissional.MatrizCurricular.Fk_DisciplinaColumn.Group("Fk_Disciplina"), _
               DALProfissional.MatrizCurricular.Fk_ComponenteFormacaoColumn.Group("Fk_ComponenteFormacao"), _
               DALProfissional.MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.Group("Fk_GrupoOpcaoDisciplinar"), _
               DALProfissional.LinhaMatricula.DataSituacaoColumn.Max("DataSituacao"), _
               DALProfissional.Disciplina.NomeExtensoColumn.Group("NomeExtenso"), _
               DALProfissional.Disciplina.SiglaColumn.Group("Sigla"), _
               DALProfissional.OfertaCurricular.OrdemColumn.Group("Ordem")) _
          .From(DALProfissional.OfertaCurricular.Schema) _
          .InnerJoin(DALProfissional.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, DALProfissional.OfertaCurricular.Fk_DistribuicaoCurricularColumn) _
          .InnerJoin(DALProfissional.MatrizCurricular.Pk_MatrizCurricularColumn, DALProfissional.DistribuicaoCurricular.Fk_MatrizCurricularColumn) _
          .InnerJoin(DALProfissional.OfertaTurno.Fk_OfertaCurricularColumn, DALProfissional.OfertaCurricular.Pk_OfertaCurricularColumn) _
          .InnerJoin(DALProfissional.LinhaMatricula.Fk_OfertaTurnoColumn, DALProfissional.OfertaTurno.Pk_OfertaTurnoColumn) _
          .InnerJoin(DALProfissional.Matricula.Pk_MatriculaColumn, DALProfissional.LinhaMatricula.Fk_MatriculaColumn) _
          .InnerJoin(DALProfissional.Disciplina.Pk_DisciplinaColumn, DALProfissional.MatrizCurricular.Fk_DisciplinaColumn) _
          .Where(DALProfissional.OfertaCurricular.Columns.CargaHoraria).IsGreaterThan(0) _
          .And(DALProfissional.Matricula.Columns.Pk_Matricula).IsEqualTo(idMatricula) _
          .And(DALProfissional.LinhaMatricula.Columns.Fk_SituacaoMatricula).IsEqualTo(1) 'Vamos ter em consideração apenas as matriculadas em Ensino (Evitamos que apareçam disciplinas de avaliação, que não vão aparecer em mais lado nenhum)

        If ((idsDisciplina IsNot Nothing) AndAlso (idsDisciplina.Any)) Then
            query.And(DALProfissional.MatrizCurricular.Columns.Fk_Disciplina).In(idsDisciplina)
        End If

        query.OrderAsc(DALProfissional.OfertaCurricular.Columns.Ordem)

        Dim dt As DataTable = query.ExecuteDataSet.Tables(0)
        Dim nome As String
        Dim ComponenteFormacao As Integer
        Dim GrupoDisciplinar As Integer
        Dim tmp As DL54_DisciplinaComNome

        For Each dr As DataRow In dt.Rows

            nome = ""

            ComponenteFormacao = dr.Try("Fk_ComponenteFormacao", 0)
            GrupoDisciplinar = dr.Try("Fk_GrupoOpcaoDisciplinar", 0)

            ' This applies the same rule as GetDisciplinasTurma_Profissional: component 14 with a
            ' non-zero option group adds " - F. Técnica", so "Inglês" with component 14 and group
            ' 2 becomes "Inglês - F. Técnica". The > 0 test is already implied by = 14.
            If (ComponenteFormacao > 0) AndAlso (ComponenteFormacao = 14) And (GrupoDisciplinar <> 0) Then
                nome = "F. Técnica"
            End If

            Dim nomeDisciplina As String = CStr(dr("NomeExtenso"))

            If nome <> "" Then
                nomeDisciplina = nomeDisciplina & " - " & nome
            End If

            ' Sigla is passed as both the reduced name and the sigla, as in the other professional
            ' mappings.
            tmp = New DL54_DisciplinaComNome(dr.Try("Fk_Disciplina", 0), GrupoDisciplinar, ComponenteFormacao, nomeDisciplina, dr.Try("Sigla"), dr.Try("Sigla"))
            retorno.Add(tmp)
        Next

        Return retorno
    End Function

#End Region

#Region "GetTurmaAluno"
    Public Shared Function GetTurmaAluno(idAluno As Integer, anoLetivo As Integer) As DL54_TurmaAluno

        ' Only regular ids are wrapped into a one-element list, and the lookup is made with
        ' apenasMatriculados False.
        Dim turmas = GetTurmasAlunos((New Integer() {idAluno}).ToList, anoLetivo, False)

        ' Callers always get an object, never Nothing. When the student has no class in that year,
        ' the object carries only the student id.
        If (Not turmas.Any) Then
            Return New DL54_TurmaAluno(idAluno)
        End If

        ' With a single id requested, the first dictionary entry is that student's entry.
        Dim f = turmas.First
        Return f.Value

    End Function
#End Region

#Region "GetTurmasAlunos"

    Friend Shared Function GetTurmasAlunos(idsAlunos As IEnumerable(Of Integer), anoLetivo As Integer, Optional apenasMatriculados As Boolean = False) As Dictionary(Of Integer, DL54_TurmaAluno)
        Dim retorno As New Dictionary(Of Integer, DL54_TurmaAluno)
        ' Null or empty input returns an empty dictionary without calling the service. A null or
        ' empty service result is treated the same way.
        If (idsAlunos Is Nothing) OrElse (Not idsAlunos.Any) Then
            Return retorno
        End If

        Dim hash = GLOBAL_.AlunoTurmaService.GetTurmasAlunos(idsAlunos, anoLetivo, apenasMatriculados)

        If (hash Is Nothing) OrElse (Not hash.Any) Then
            Return retorno
        End If

        ' Keys are kept as the service returned them, and each value is copied field by field into
        ' a DL54_TurmaAluno.
        Return hash.ToDictionary(Function(x) x.Key, Function(z)
                                                         Return New DL54_TurmaAluno(z.Value.IdAluno, z.Value.IdAno, z.Value.Ano, z.Value.IdTurma, z.Value.Turma, z.Value.IdAnoAluno, z.Value.AnoAluno, z.Value.NivelEnsino, z.Value.IdEscola, z.Value.Aplicacao, z.Value.IdMatricula)
                                                     End Function)
    End Function

#End Region

#Region "GetDisciplinasComNome"

    '''<summary>
    ''' Vai buscar os nomes e siglas das disciplinas. Sempre a aplicação correcta (ao contrário do código antigo, que presumia as que vinham mais dados que fosse profissional
    '''(o que fazia com que fosse regular). 
    '''</summary>
    Friend Shared Function HashNomesDisciplinas(app As Integer, idsDisciplina As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
        ' app is an Integer here and is compared directly with the AppItem.Profissional value.
        If (app = AppItem.Profissional) Then
            Return EnsinoBasico.UtilService.HashNomesDisciplinasProfissional(idsDisciplina)
        Else
            Return EnsinoBasico.UtilService.HashNomesDisciplinas(idsDisciplina)
        End If
    End Function

    '''<summary>
    ''' Vai buscar os nomes e siglas das disciplinas. Sempre a aplicação correcta (ao contrário do código antigo, que presumia as que vinham mais dados que fosse profissional
    '''(o que fazia com que fosse regular). 
    '''</summary>
    Friend Shared Function HashSiglasDisciplinas(app As Integer, idsDisciplina As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
        ' Only Item2 of each tuple is kept. GetDisciplinasComNome uses this value as the sigla.
        Dim hash = HashNomeESiglaDisciplinas(app, idsDisciplina)

        Return hash.ToDictionary(Function(x) x.Key, Function(z)
                                                        Return z.Value.Item2
                                                    End Function)

    End Function

    '''<summary>
    ''' Vai buscar os nomes e siglas das disciplinas. Sempre a aplicação correcta (ao contrário do código antigo, que presumia as que vinham mais dados que fosse profissional
    '''(o que fazia com que fosse regular). 
    '''</summary>
    Friend Shared Function HashNomeESiglaDisciplinas(app As Integer, idsDisciplina As IEnumerable(Of Integer)) As Dictionary(Of Integer, Tuple(Of String, String))
        Return EnsinoBasico.UtilService.HashNomeESiglaDisciplinas(app, idsDisciplina)
    End Function

#End Region

    ''' <summary>
    ''' Recebe uns dls 54 diciplinas e devolve-os como 54s "com nome e sigla"
    ''' </summary>
    Public Shared Function GetDisciplinasComNome(app As AppItem, discips As List(Of DL54_Disciplina)) As List(Of DL54_DisciplinaComNome)
        Dim retorno As New List(Of DL54_DisciplinaComNome)
        ' Names and siglas for all distinct subject ids are fetched in one lookup before the loop.
        Dim hashNomes As Dictionary(Of Integer, Tuple(Of String, String)) = HashNomeESiglaDisciplinas(app, discips.Select(Function(x) x.Id).Distinct.ToList)
        Dim tmp As DL54_DisciplinaComNome

        Dim f As Tuple(Of String, String)
        ' Grouping by Id keeps only the first entry for each subject. Entries for the same subject
        ' with a different group or type are dropped, and the output keeps the order in which each
        ' id first appears.
        For Each grupo In discips.GroupBy(Function(x) x.Id)
            Dim d As DL54_Disciplina = grupo.First
            ' A subject missing from the lookup gets "N/A" as its name, reduced name and sigla.
            f = hashNomes.Try(d.Id, Tuple.Create("N/A", "N/A"))

            tmp = New DL54_DisciplinaComNome(d.Id, d.IdGrupo, d.IdTipo, f.Item1, f.Item2, f.Item2)
            retorno.Add(tmp)
        Next


        Return retorno

    End Function

#Region "GetTurmasDistintasFromSubMedidas"

    Public Shared Function GetTurmasDistintasFromSubMedidas(subMedidas As List(Of DL54_Sub_MedidaAlunoDisciplina)) As List(Of DL54_Turma)
        Dim retorno As New List(Of DL54_Turma)

        Dim turmas As Dictionary(Of Integer, TurmaSimples)
        ' Class names are looked up once per originating application, because each call to
        ' GetNomesTurmas takes a single application together with the distinct class ids from that
        ' application.
        For Each aD In subMedidas.GroupBy(Function(x) x.DadosAlunoDisciplina.AplicacaoOrigem)
            turmas = TurmaRegularService.GetNomesTurmas(aD.Key, aD.Select(Function(y) y.DadosAlunoDisciplina.IdTurma).Distinct.ToList)

            For Each f In turmas
                ' A class id that appears under two applications yields two entries, one per
                ' application. The fields not known here are filled with empty strings.
                retorno.Add(New DL54_Turma(aD.Key, f.Value.IdAno, "", f.Key, "", f.Value.Nome))
            Next

        Next


        Return retorno
    End Function

#End Region

End Class
