Imports InovarDal
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Shared
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_
Imports ServiceStack.OrmLite

Partial Public Class DL54_Service

    ''' <summary>
    ''' Deletes the processes and the rows that hang on them (measures, questionnaire answers,
    ''' responsibles, internships). Logs stay. An empty list does nothing.
    ''' </summary>
    Friend Shared Sub DeleteProcessos(db As IDbConnection, idsProcessos As List(Of Integer))
        ' Nothing or an empty list returns before any delete, so no statement runs with an empty
        ' Contains filter.
        If idsProcessos Is Nothing OrElse idsProcessos.Count = 0 Then Exit Sub

        ' Dependent rows go first and the process rows last, so no measure, answer, responsible or
        ' internship is left pointing at a deleted process.
        db.Delete(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) idsProcessos.Contains(x.IdProcesso))
        db.Delete(Of DL54_QuestionarioRespostas)(Function(x) idsProcessos.Contains(x.IdProcesso))
        db.Delete(Of DL54_Responsavel)(Function(x) idsProcessos.Contains(x.IdProcesso))
        db.Delete(Of IdentOrmModel.DL54_Estagio)(Function(x) idsProcessos.Contains(x.IdProcesso))
        db.Delete(Of DL54_Processo)(Function(x) idsProcessos.Contains(x.Id))
    End Sub

    ''' <summary>
    ''' Sets Proposta and/or Decidida (those given) on the process's rows of the given measures, adding
    ''' the measures not yet there; other measures stay. With notificar, the new selective/additional
    ''' measures are notified as SaveProcessoCompleto does.
    ''' </summary>
    Friend Shared Sub AddUpdateMedidasProcesso(db As IDbConnection, idSinalizacao As Integer, idProcesso As Integer, idsMedidas As IEnumerable(Of Integer),
                                               proposta As Boolean?, decidida As Boolean?, user As String, notificar As Boolean, idUser As Integer)
        ' The rows are read twice on purpose. antes keeps the rows untouched, as they were before
        ' this call, for the notification, while the objects in atuais are changed and saved
        ' below.
        Dim antes = db.Select(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso)
        Dim atuais = db.Select(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso)

        ' Distinct matters because atuais is not refreshed after an insert: a repeated id would
        ' otherwise be added twice.
        For Each idMedida In idsMedidas.Distinct
            Dim row = atuais.FirstOrDefault(Function(x) x.IdMedida = idMedida)
            If row Is Nothing Then
                ' A missing flag becomes False on a new row: proposta True with decidida Nothing
                ' gives Proposta True, Decidida False.
                AddMedidaProcesso(db, idProcesso, idMedida, proposta.GetValueOrDefault, decidida.GetValueOrDefault, user)
                Continue For
            End If
            ' On an existing row, a Nothing flag leaves the stored value as it was.
            If proposta.HasValue Then row.Proposta = proposta.Value
            If decidida.HasValue Then row.Decidida = decidida.Value
            db.Save(row, user)
        Next

        If notificar Then
            ' Re-read after the saves so the comparison also sees the rows just added.
            Dim depois = db.Select(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso)
            DL54_NotificationService.CheckAndNotifyMedidasSelectivasAdicionais(idSinalizacao, antes, depois, idUser)
        End If
    End Sub

    Private Shared Function BuildProcessoCompleto(raw As DL54_DadosProcessoHelperService.DadosProcessoRaw, sinalizacao As DL54_Sinalizacao) As DL54_ProcessoCompleto
        Dim r As New DL54_ProcessoCompleto With {.Sinalizacao = sinalizacao}
        Dim p = raw.Processo
        ' Without a process row, only the referral is filled and every other member keeps its
        ' default.
        If p Is Nothing Then Return r

        r.Id = p.Id
        r.Ativo = p.Ativo
        r.Fundamentacao = p.Fundamentacao
        r.EstrategiasDificuldades = p.EstrategiasDificuldades
        r.IneficienciaMedidas = p.IneficienciaMedidas
        r.Homologacao = p.Homologacao
        r.RTPAprovadoPorEE = p.RTPAprovadoPorEE
        r.RTPAprovadoPorEEData = p.RTPAprovadoPorEEData
        r.TemRTP = p.RTP
        r.TemPEI = p.PEI
        r.TemPIT = p.PIT

        ' Measure rows are built against the full list of the process's year, then their state is
        ' checked for that same year.
        r.Medidas = BuildMedidasProcesso(raw.Medidas, DL54_MedidasService.Load(p.AnoLetivo))
        r.EstadoMedidas = VerificaEstadoProcessoMedidas(p.AnoLetivo, r.Medidas)

        ' When several answers share a type, the first one wins; none gives Nothing.
        r.RTP = raw.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.RTP)
        r.PEI = raw.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.PEI)
        r.PIT = raw.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.PIT)

        r.ResponsaveisImplementacaoMedidas = ConvertResponsaveisToDTO(raw.Responsaveis, DL54_ResponsavelType.ResponsaveisImplementacaoMedidasRTP)
        r.ResponsaveisPIT = ConvertResponsaveisToDTO(raw.Responsaveis, DL54_ResponsavelType.ResponsaveisImplementacaoMedidasPIT)
        r.Estagios = ConvertEstagiosToDTO(raw.Estagios)

        r.TemRelatoriosAssociados = p.RTP OrElse p.PEI OrElse p.PIT
        ' Taken from the raw rows: one decided row is enough.
        r.TemMedidasValidadas = raw.Medidas.Any(Function(x) x.Decidida)
        r.IsAprovadoEE = p.RTPAprovadoPorEE.GetValueOrDefault
        Return r
    End Function

    ''' <summary>
    ''' One entry per process found, in the order of the ids: referral data, signaller's name, the
    ''' process's texts, the student's class and measures (decided only when apenasDecididas).
    ''' </summary>
    Public Shared Function GetDadosReportIdentificacaoNecessidades(idsProcessos As List(Of Integer), comDisciplinasPorMedida As Boolean, apenasDecididas As Boolean) As List(Of DL54_IdentificacaoNecessidades)
        Dim result As New List(Of DL54_IdentificacaoNecessidades)
        ' Nothing or empty returns before any connection is opened.
        If idsProcessos Is Nothing OrElse Not idsProcessos.Any Then Return result

        Dim processos As List(Of DL54_Processo)
        Dim sinalizacoes As Dictionary(Of Integer, IdentOrmModel.DL54_Sinalizacao)
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            processos = db.Select(Of DL54_Processo)(Function(x) idsProcessos.Contains(x.Id))
            ' Returning inside Using still disposes the connection.
            If Not processos.Any Then Return result
            Dim idsSinalizacoes = processos.Select(Function(x) x.IdSinalizacao).Distinct.ToList
            sinalizacoes = db.Select(Of IdentOrmModel.DL54_Sinalizacao)(Function(x) idsSinalizacoes.Contains(x.Id)).ToDictionary(Function(x) x.Id)
        End Using

        ' apenasDecididas passes True as the filter, otherwise Nothing. The lookup gives an empty
        ' sequence for a process with no measures instead of failing.
        Dim medidas = GetMedidasAlunosPorIdProcesso(processos.Select(Function(x) x.Id).ToList, If(apenasDecididas, True, New Boolean?), Nothing).ToLookup(Function(x) x.IdProcesso)
        Dim nomes = UtilizadorService.HashNomesUtilizadores(sinalizacoes.Values.Select(Function(x) x.IdUtilizador).Distinct.ToList)
        Dim turmas As New Dictionary(Of String, DL54_TurmaAluno)
        ' Classes are read one year at a time and keyed year#student: year 2026 and student 42
        ' give "2026#42", so a student with processes in two years keeps both classes.
        For Each g In processos.GroupBy(Function(x) x.AnoLetivo)
            For Each t In DL54_Service_PorAplicacao.GetTurmasAlunos(g.Select(Function(x) x.IdAluno).Distinct.ToList, g.Key)
                turmas(g.Key & "#" & t.Key) = t.Value
            Next
        Next

        ' Walks the caller's ids rather than the rows so the output keeps their order; a repeated
        ' id yields a repeated entry.
        For Each id In idsProcessos
            Dim p = processos.Find(Function(x) x.Id = id)
            ' Ids with no process, or whose referral is not found, produce no entry.
            If p Is Nothing OrElse Not sinalizacoes.ContainsKey(p.IdSinalizacao) Then Continue For
            Dim s = sinalizacoes(p.IdSinalizacao)
            Dim turma As DL54_TurmaAluno = Nothing
            ' A student without a class that year still gets a DL54_TurmaAluno holding only the
            ' student id.
            If Not turmas.TryGetValue(p.AnoLetivo & "#" & p.IdAluno, turma) Then turma = New DL54_TurmaAluno(p.IdAluno)

            ' The signaller's name falls back to an empty string when the user is not in nomes.
            Dim item As New DL54_IdentificacaoNecessidades With {
                .AnoLetivo = p.AnoLetivo, .IdProfessor = s.IdProfessor, .IdUtilizador = s.IdUtilizador, .DataSinalizacao = s.Data,
                .IdProcesso = p.Id, .IdAluno = p.IdAluno, .Fundamentacao = p.Fundamentacao, .EstrategiasDificuldades = p.EstrategiasDificuldades,
                .NomeSinalizador = If(nomes.ContainsKey(s.IdUtilizador), nomes(s.IdUtilizador), ""), .Turma = turma}
            ' Sorted by category, then by the measure's order within it.
            item.Medidas = medidas(p.Id).OrderBy(Function(x) x.IdCategoria).ThenBy(Function(x) x.Ordem).ToList

            ' Subject names are fetched only when asked for and when there are measures; measures
            ' with no subject keep their empty Disciplinas list.
            If comDisciplinasPorMedida AndAlso item.Medidas.Any Then
                Dim disciplinas = DL54_AcomodacoesAlunoService.GetNomeDisciplinasMedidas(p.AnoLetivo, p.IdAluno, item.Medidas.Select(Function(x) x.IdMedida).ToList)
                For Each m In item.Medidas
                    If disciplinas.ContainsKey(m.IdMedida) Then m.Disciplinas = disciplinas(m.IdMedida)
                Next
            End If
            result.Add(item)
        Next

        Return result
    End Function

    ''' <summary>
    ''' The year's referrals made by the teacher or of the given students.
    ''' </summary>
    Private Shared Function GetSinalizacoesFromDB(anoLetivo As Integer, idProfessor As Integer, idsAlunos As List(Of Integer)) As List(Of IdentOrmModel.DL54_Sinalizacao)
        ' No students means only the teacher's own referrals; otherwise those plus any referral of
        ' the listed students.
        If idsAlunos Is Nothing OrElse Not idsAlunos.Any Then
            Return IdentDataConnection.Select(Of IdentOrmModel.DL54_Sinalizacao)(Function(x) x.AnoLetivo = anoLetivo AndAlso x.IdProfessor = idProfessor)
        End If
        Return IdentDataConnection.Select(Of IdentOrmModel.DL54_Sinalizacao)(Function(x) x.AnoLetivo = anoLetivo AndAlso (x.IdProfessor = idProfessor OrElse idsAlunos.Contains(x.IdAluno)))
    End Function

    ''' <summary>
    ''' The student's validated sub-measures of the year, of any class and application.
    ''' </summary>
    Friend Shared Function GetSubMedidasValidadas(db As IDbConnection, idAluno As Integer, anoLetivo As Integer) As List(Of DL54_AcomodacaoAluno)
        ' The reading is done by the five-argument overload; this one only fixes its last two
        ' arguments to Nothing.
        Return GetSubMedidasValidadas(db, idAluno, anoLetivo, Nothing, Nothing)
    End Function

End Class
