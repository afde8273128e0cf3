' Copies a student's decided support measures, as the text block built by
' DL54_SintesesGlobaisService, into the observations of the global synthesis, either for one
' student or for every student of a class. The public entry points differ only in whether a
' semester moment or a numeric period identifies the record. All of them go through
' AplicarMedidas, which fetches the texts for every student in one call, skips empty ones and
' passes each remaining student to GravaObservacoes. GravaObservacoes reads the current record,
' appends the new block to its observations, and saves through SintesesIntercalaresService or as
' an EquipaPedagogicaSintese row, depending on Intercalar.
Imports InovarDal.IdentOrmModel
Imports InovarProfissionalDAL
Imports InovarProfissionalDAL.DALDTOs
Imports InovarProfissionalDAL.DAL


Public Class DL54_SintesesGlobaisProfissionalService

#Region "Public Methods"

    ''' <summary>
    ''' Semester variant: passes period 0, and AplicarMedidas then writes momento.Id as the period
    ''' instead.
    ''' </summary>
    Public Shared Sub AplicarMedidasTurmaSemestres(anoLetivo As Integer, idTurma As Integer, momento As OrganizacaoPeriodo, idMatriculaIgnorar As Integer, utilizadorLOG As String, Intercalar As Boolean, PKMomentoAvaliacaoIntercalar As String)
        AplicarMedidasTurma(anoLetivo, idTurma, 0, momento, idMatriculaIgnorar, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
    End Sub

    ''' <summary>
    ''' Period variant: momento is Nothing, so the numeric periodo is what gets written.
    ''' </summary>
    Public Shared Sub AplicarMedidasTurmaPeriodos(anoLetivo As Integer, idTurma As Integer, periodo As Integer, idMatriculaIgnorar As Integer, utilizadorLOG As String, Intercalar As Boolean, PKMomentoAvaliacaoIntercalar As String)
        AplicarMedidasTurma(anoLetivo, idTurma, periodo, Nothing, idMatriculaIgnorar, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
    End Sub

    Private Shared Sub AplicarMedidasTurma(anoLetivo As Integer, idTurma As Integer, periodo As Integer, momento As OrganizacaoPeriodo, idMatriculaIgnorar As Integer, utilizadorLOG As String, Intercalar As Boolean, PKMomentoAvaliacaoIntercalar As String)
        Dim daProfessorWebServise As New ProfessorWebServise()
        Dim listaAlunosProfessorDirectorTurmaSintesesGlobais As List(Of DTOAlunosDaDisciplinaDoProfessor) = daProfessorWebServise.DaListaAlunosProfessorDirectorTurmaSintesesGlobais(idTurma)

        ' Grouping by FK_Aluno keeps the first IDMatricula of a student listed more than once, so
        ' ToDictionary never meets a duplicate key.
        Dim idsAlunoMatricula = listaAlunosProfessorDirectorTurmaSintesesGlobais.GroupBy(Function(x) x.FK_Aluno).ToDictionary(Function(x) x.Key, Function(z) z.First.IDMatricula)

        AplicarMedidas(anoLetivo, idTurma, idsAlunoMatricula, periodo, momento, idMatriculaIgnorar, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
    End Sub

    Public Shared Sub AplicarMedidasAlunoSemestres(anoLetivo As Integer, idTurma As Integer, idAluno As Integer, idMatricula As Integer, momento As OrganizacaoPeriodo, utilizadorLOG As String, Intercalar As Boolean, PKMomentoAvaliacaoIntercalar As String)
        AplicarMedidasAluno(anoLetivo, idTurma, idAluno, idMatricula, 0, momento, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
    End Sub

    Public Shared Sub AplicarMedidasAlunoPeriodos(anoLetivo As Integer, idTurma As Integer, idAluno As Integer, idMatricula As Integer, periodo As Integer, utilizadorLOG As String, Intercalar As Boolean, PKMomentoAvaliacaoIntercalar As String)
        AplicarMedidasAluno(anoLetivo, idTurma, idAluno, idMatricula, periodo, Nothing, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
    End Sub

    Private Shared Sub AplicarMedidasAluno(anoLetivo As Integer, idTurma As Integer, idAluno As Integer, idMatricula As Integer, periodo As Integer, momento As OrganizacaoPeriodo, utilizadorLOG As String, Intercalar As Boolean, PKMomentoAvaliacaoIntercalar As String)
        Dim idsAlunoMatricula As New Dictionary(Of Integer, Integer)()
        idsAlunoMatricula(idAluno) = idMatricula

        ' Passes -1 as the matrícula to skip, so the given matrícula is skipped only if it is
        ' itself -1.
        AplicarMedidas(anoLetivo, idTurma, idsAlunoMatricula, periodo, momento, -1, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' A student is skipped when its matrícula equals idMatriculaIgnorar, when it has no decided
    ''' measure (no key in medidasPorAluno), or when its text is blank.
    ''' </summary>
    Private Shared Sub AplicarMedidas(anoLetivo As Integer, idTurma As Integer, idsAlunoMatricula As Dictionary(Of Integer, Integer), periodo As Integer, momento As OrganizacaoPeriodo, idMatriculaIgnorar As Integer, utilizadorLOG As String, Intercalar As Boolean, PKMomentoAvaliacaoIntercalar As String)
        Dim medidasPorAluno = DL54.DL54_SintesesGlobaisService.GetMedidasAlunosTextoParaSinteses(anoLetivo, idsAlunoMatricula.Keys.ToList())

        For Each kv In idsAlunoMatricula
            If kv.Value = idMatriculaIgnorar Then Continue For

            If Not medidasPorAluno.ContainsKey(kv.Key) Then Continue For

            Dim observacoes = medidasPorAluno(kv.Key)
            If (String.IsNullOrWhiteSpace(observacoes)) Then Continue For

            ' With a moment, its Id is stored as the period. PKMomentoAvaliacaoIntercalar is
            ' passed unchanged in both branches and is used only on the intercalar path.
            If (momento IsNot Nothing) Then

                GravaObservacoes(idTurma, kv.Key, kv.Value, momento.Id, observacoes, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
            Else
                GravaObservacoes(idTurma, kv.Key, kv.Value, periodo, observacoes, utilizadorLOG, Intercalar, PKMomentoAvaliacaoIntercalar)
            End If
        Next
    End Sub

    Private Shared Sub GravaObservacoes(idTurma As Integer, idAluno As Integer, idMatricula As Integer, periodo As Integer, observacoes As String, utilizadorLOG As String, Intercalar As Boolean, idMomentoAvaliacao As String)
        If String.IsNullOrWhiteSpace(observacoes) Then Return

        ' The existing record is read first so its key and current observations are kept. When
        ' none is found, the helper keeps its defaults (key 0, Observacoes ""), and the new block
        ' becomes the whole text.
        Dim dados As SintesesHelper = GetDadosSintesesGlobais(idTurma, idAluno, periodo, Intercalar, idMatricula, idMomentoAvaliacao)

        ' The block is appended, not replaced: existing "Notas" becomes "Notas", a newline, then
        ' the block. Running this again appends the block a second time.
        Dim observacoesNovo = DL54.DL54_SintesesGlobaisService.BuildTextoSinteses(dados.Observacoes, observacoes)

        If Intercalar Then

            Dim svc As New SintesesIntercalaresService()
            ' An empty list of qualitative evaluations is sent, so only the global synthesis text
            ' and the key found above are saved.
            svc.SaveSinteseGlobal(dados.Pk_EquipaPedagogicaSinteses, New List(Of DTOAvaliacaoQualitativaIntercalar), idAluno, idTurma, idMatricula, idMomentoAvaliacao, observacoesNovo, utilizadorLOG)
        Else

            Dim sintese As New EquipaPedagogicaSintese(dados.Pk_EquipaPedagogicaSinteses)
            sintese.Fk_Matricula = idMatricula
            sintese.Fk_Turma = idTurma
            sintese.Fk_Aluno = idAluno
            sintese.Periodo = periodo
            sintese.Observacoes = observacoesNovo
            sintese.Save(utilizadorLOG)

        End If
    End Sub

    ''' <summary>
    ''' The intercalar path asks SintesesIntercalaresService for the moment's record. The regular
    ''' path resolves the key from aluno, turma and period, then loads that row. If no row is found,
    ''' an empty helper is returned.
    ''' </summary>
    Private Shared Function GetDadosSintesesGlobais(idTurma As Integer, idAluno As Integer, periodo As Integer, Intercalar As Boolean, idMatricula As Integer, idMomentoAvaliacao As String) As SintesesHelper

        If Intercalar Then
            Dim ObjSinteseIntercalarGlobal = New SintesesIntercalaresService().GetDadosSinteseGlobalIntercalar(idMomentoAvaliacao, idMatricula, idAluno, idTurma, 1)

            Dim existeSintese As New SintesesHelper()
            existeSintese.Pk_EquipaPedagogicaSinteses = ObjSinteseIntercalarGlobal._PKSinteseIntercalarGlobal
            existeSintese.Observacoes = ObjSinteseIntercalarGlobal._Observacoes
            Return existeSintese

        Else
            Dim pkEquipaPedagogicaSintese = New ProfessorService().DaPKEquipaPedagogicaSinteses(idAluno, idTurma, periodo)
            ' The filter is on the primary key, so at most one row comes back, read into the three
            ' helper columns.
            Dim sinteses As List(Of SintesesHelper) = DB.Select(EquipaPedagogicaSintese.Columns.Fk_Matricula, EquipaPedagogicaSintese.Columns.Observacoes, EquipaPedagogicaSintese.Columns.Pk_EquipaPedagogicaSinteses).From(EquipaPedagogicaSintese.Schema).Where(EquipaPedagogicaSintese.Columns.Pk_EquipaPedagogicaSinteses).IsEqualTo(pkEquipaPedagogicaSintese).ExecuteTypedList(Of SintesesHelper)()

            If sinteses.Any Then Return sinteses.First()
        End If

        Return New SintesesHelper()
    End Function

#End Region


    ''' <summary>
    ''' Single-student pass-through to the DL54 builder; returns an empty string when the student
    ''' has no decided measure.
    ''' </summary>
    Public Shared Function GetMedidasAlunoTextoParaSinteses(anoLetivo As Integer, idAluno As Integer) As String
        Return DL54.DL54_SintesesGlobaisService.GetMedidasAlunoTextoParaSinteses(anoLetivo, idAluno)
    End Function

#Region "Helper"

    ''' <summary>
    ''' Target type for the typed queries; Observacoes defaults to "", so a missing record
    ''' contributes no existing text.
    ''' </summary>
    Private Class SintesesHelper
        Public Property Fk_Matricula As Integer
        Public Property Observacoes As String = ""
        Public Property Pk_EquipaPedagogicaSinteses As Integer
    End Class

#End Region
End Class
