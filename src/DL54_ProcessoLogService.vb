' Keeps an audit trail of DL54_ProcessoLog rows, each keyed by school year, student, sinalização
' and processo, and reads that trail back. On the read side, GetAlunosComLogs finds the students
' who have log rows in a year and adds their identification and class data, while the GetLogs
' functions project stored rows to DL54_Log. On the write side, the Friend subs build Portuguese
' description strings and pass them through SaveLog or SaveLogs, which add the user and ip via
' DL54_Service.BuildUserAndIp and insert the rows. ProcessoGravadoV2 compares an original and an
' altered DadosProcessoRaw snapshot in a fixed order: measures, then the RTP, PIT and PEI reports,
' then EE approval and homologation. All members are Shared and keep no state between calls.
Imports InovarDal
Imports InovarDal.IdentOrmModel
Imports InovarDal.QuestionariosCommonObjects
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports ServiceStack.OrmLite

Public Class DL54_ProcessoLogService

#Region "GETS"
    ''' <summary>
    ''' Uses one distinct-id query and then two batch lookups. It returns an empty list when the
    ''' year has no log rows or when no identifications come back. Only students returned by
    ''' GetIdentificacoesSimples appear in the result.
    ''' </summary>
    Public Shared Function GetAlunosComLogs(anoLetivo As Integer) As List(Of DL54_Aluno)
        Dim infoAlunos As List(Of InovarServices.DALDTOs.DTOAlunoIdentSimples)
        Dim alunosComLogs As New List(Of DL54_Aluno)
        Dim idsAlunos As New List(Of Integer)
        Using db As IDbConnection = IdentDataConnection.DBFactory.OpenDbConnection
            ' SelectDistinct gives each student id once, even when that student has many log rows
            ' in the year.
            Dim q = db.CreateExpression(Of DL54_ProcessoLog).SelectDistinct(Function(x) x.IdAluno). _
                Where(Function(x) x.AnoLetivo = anoLetivo)
            ' The Using block closes the connection before the calls to other services below.
            idsAlunos = db.SqlList(Of Integer)(q.ToSelectStatement)
        End Using
        If idsAlunos.Any = False Then
            Return alunosComLogs
        End If
        Dim servicoAlunos = New AlunoService()
        infoAlunos = servicoAlunos.GetIdentificacoesSimples(idsAlunos)
        If infoAlunos Is Nothing OrElse infoAlunos.Any = False Then
            Return alunosComLogs
        End If
        ' The returned dictionary is keyed by student id. It is used only to attach class data to
        ' each student.
        Dim dictTurmasAlunos = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, anoLetivo, False)
        For Each aluno In infoAlunos
            Dim idAluno = aluno.IdAluno

            Dim entry = New DL54_Aluno(aluno.IdAluno, aluno.Nome, aluno.Processo)
            'turma
            If dictTurmasAlunos.ContainsKey(idAluno) Then
                entry.DadosTurma = dictTurmasAlunos(idAluno).DadosTurma
            Else
                ' A student with no class entry is kept, with a placeholder DL54_Turma that holds
                ' zero and empty values, rather than being dropped.
                entry.DadosTurma = New DL54_Turma(AppItem.Escola_DL54, 0, "", 0, "")
            End If
            alunosComLogs.Add(entry)
        Next
        Return alunosComLogs
    End Function

    ''' <summary>
    ''' Returns every log row for the student in that year, in whatever order the database returns
    ''' them. No ordering is applied here.
    ''' </summary>
    Public Shared Function GetLogsAluno(anoLetivo As Integer, idAluno As Integer) As List(Of DL54_Log)
        Dim l = IdentDataConnection.Select(Of DL54_ProcessoLog)(Function(x) x.AnoLetivo = anoLetivo AndAlso _
                                                                  x.IdAluno = idAluno)
        Return ConvertToDTO(l)
    End Function

    ''' <summary>
    ''' Matches on the sinalização id alone, so the rows may span several years and processos.
    ''' </summary>
    Public Shared Function GetLogsSinalizacao(idSinalizacao As Integer) As List(Of DL54_Log)
        Dim l = IdentDataConnection.Select(Of DL54_ProcessoLog)(Function(x) x.IdSinalizacao = idSinalizacao)
        Return ConvertToDTO(l)
    End Function

    ''' <summary>
    ''' Matches on the processo id alone.
    ''' </summary>
    Public Shared Function GetLogsProcesso(idProcesso As Integer) As List(Of DL54_Log)
        Dim l = IdentDataConnection.Select(Of DL54_ProcessoLog)(Function(x) x.IdProcesso = idProcesso)
        Return ConvertToDTO(l)
    End Function


    ''' <summary>
    ''' Keeps only the description, date and user of each row. The year and the student, sinalização
    ''' and processo ids are not carried into DL54_Log.
    ''' </summary>
    Private Shared Function ConvertToDTO(source As IEnumerable(Of DL54_ProcessoLog)) As List(Of DL54_Log)
        Return (From l As DL54_ProcessoLog In source
               Select New DL54_Log(l.Descricao, l.Data, l.User)).ToList()
    End Function


#End Region

#Region "INSERTS"
    ''' <summary>
    ''' The message is "Associado " followed by the enum member name. For example, tipo RTP gives
    ''' "Associado RTP".
    ''' </summary>
    Friend Shared Sub ReportAssociado(tipo As DL54_TipoQuestionario, anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, user As String, ip As String)
        Dim mensagem As String = "Associado " & tipo.ToString
        SaveLog(anoLetivo, idAluno, idSinalizacao, idProcesso, mensagem, user, ip)
    End Sub

    ''' <summary>
    ''' Builds one row per imported processo, all with the same message and the same user/ip string,
    ''' and inserts them in a single call. The message reads "Criada sinalização (importação do ano
    ''' anterior)".
    ''' </summary>
    Friend Shared Sub SinalizacoesCriadasByImportacao(anoLetivo As Integer, importacoes As List(Of DL54_ProcessoParaImportar), user As String, ip As String)
        Dim msg As String = GetTextoSinalizacao(False, False) & " (importação do ano anterior)"
        Dim userip As String = DL54_Service.BuildUserAndIp(user, ip)
        Dim logs = (From imp In importacoes
                       Select New DL54_ProcessoLog(anoLetivo, imp.Processo.IdAluno, imp.Processo.IdSinalizacao, imp.Processo.Id, msg, userip)).ToArray
        IdentDataConnection.Insert(Of DL54_ProcessoLog)(logs)
    End Sub

    Friend Shared Sub SinalizacaoCriada(byacomodacoes As Boolean, anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, user As String, ip As String)
        ' Passes eliminada False, so the text begins with "Criada".
        Dim msg As String = GetTextoSinalizacao(byacomodacoes, False)
        SaveLog(anoLetivo, idAluno, idSinalizacao, idProcesso, msg, user, ip)
    End Sub

    Friend Shared Sub SinalizacaoApagada(byacomodacoes As Boolean, anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, user As String, ip As String)
        ' Passes eliminada True, so the text begins with "Eliminada".
        Dim msg As String = GetTextoSinalizacao(byacomodacoes, True)
        SaveLog(anoLetivo, idAluno, idSinalizacao, idProcesso, msg, user, ip)
    End Sub

    ''' <summary>
    ''' For example, (True, True) gives "Eliminada sinalização (através da marcação de
    ''' sub-medidas)", and (False, False) gives "Criada sinalização".
    ''' </summary>
    Private Shared Function GetTextoSinalizacao(byacomodacoes As Boolean, eliminada As Boolean) As String
        Dim msg As String = String.Format("{0} sinalização", If(eliminada, "Eliminada", "Criada"))
        If byacomodacoes Then
            msg &= " (através da marcação de sub-medidas)"
        End If
        Return msg
    End Function

    Friend Shared Sub RevisaoCriada(dataRevisao As Date?, anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, user As String, ip As String)
        ' When dataRevisao is Nothing, the message ends with "Criada revisão a " followed by no
        ' date.
        Dim mensagem As String = String.Format("Criada revisão a {0}", If(dataRevisao.HasValue, dataRevisao.Value.To_ddmmyyyy_ZeroPadded, ""))
        SaveLog(anoLetivo, idAluno, idSinalizacao, idProcesso, mensagem, user, ip)
    End Sub

    Friend Shared Sub RevisaoEliminada(dataRevisao As Date?, anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, user As String, ip As String)
        ' Same null handling as RevisaoCriada: without a date, the text ends right after "de ".
        Dim mensagem As String = String.Format("Eliminada revisão de {0}", If(dataRevisao.HasValue, dataRevisao.Value.To_ddmmyyyy_ZeroPadded, ""))
        SaveLog(anoLetivo, idAluno, idSinalizacao, idProcesso, mensagem, user, ip)
    End Sub

    Friend Shared Sub ProcessoHomologado(dataHomologacao As Date, anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, user As String, ip As String)
        Dim mensagem As String = "Registada homologação com data de " & dataHomologacao.To_ddmmyyyy_ZeroPadded
        SaveLog(anoLetivo, idAluno, idSinalizacao, idProcesso, mensagem, user, ip)
    End Sub

    ''' <summary>
    ''' The measure logs, the report logs and the processo-level messages are each inserted
    ''' separately, so one save can produce several rows. A later step still runs when an earlier
    ''' step found no change.
    ''' </summary>
    Friend Shared Sub ProcessoGravadoV2(dadosOriginal As DL54_DadosProcessoHelperService.DadosProcessoRaw, dadosAlterado As DL54_DadosProcessoHelperService.DadosProcessoRaw, user As String, ip As String)
        SaveLogsMedidasV2(dadosOriginal.Medidas, dadosAlterado.Medidas, dadosAlterado.Processo, user, ip)
        'RTP, PIT e PEI
        SaveLogReports(dadosOriginal, dadosAlterado, user, ip)
        Dim msgsProcesso As New List(Of String)
        'aprovação RTP pelos encarregados de educação
        If dadosOriginal.Processo.RTPAprovadoPorEE.Equals(dadosAlterado.Processo.RTPAprovadoPorEE) = False Then
            If dadosAlterado.Processo.RTPAprovadoPorEE.HasValue = False Then
                ' The removal text takes its date from the original snapshot. This requires
                ' RTPAprovadoPorEEData to have a value there, because .Value on an empty nullable
                ' throws.
                msgsProcesso.Add("Removido o parecer do EE com data de " & dadosOriginal.Processo.RTPAprovadoPorEEData.Value.To_ddmmyyyy_ZeroPadded)
            Else
                ' For example, a change to False with the date 03/02 produces "Rejeitado RTP pelo
                ' EE com a data de " followed by that date.
                msgsProcesso.Add(If(dadosAlterado.Processo.RTPAprovadoPorEE.Value, "Aprovado RTP pelo EE com a data de ", "Rejeitado RTP pelo EE com a data de ") & dadosAlterado.Processo.RTPAprovadoPorEEData.Value.To_ddmmyyyy_ZeroPadded)
            End If
        End If
        'homologação
        If dadosOriginal.Processo.Homologacao.Equals(dadosAlterado.Processo.Homologacao) = False Then
            If dadosAlterado.Processo.Homologacao.HasValue = False Then
                msgsProcesso.Add("Removida homologação com data de " & dadosOriginal.Processo.Homologacao.Value.To_ddmmyyyy_ZeroPadded)
            Else
                Dim datastr = dadosAlterado.Processo.Homologacao.Value.To_ddmmyyyy_ZeroPadded
                ' When the original had a date, the change is worded as "Alterada" instead of
                ' "Registada".
                msgsProcesso.Add(If(dadosOriginal.Processo.Homologacao.HasValue, "Alterada homologação para " & datastr, "Registada homologação com data de " & datastr))
            End If
        End If

        ' When neither field changed, nothing else is written.
        If msgsProcesso.Any = False Then Return

        SaveLogs(dadosAlterado.Processo, msgsProcesso, user, ip)
    End Sub
    ''' <summary>
    ''' Sorts each changed IdMedida into five lists: proposals added, proposals removed, decisions
    ''' added, decisions removed and changed fundamentação. It then writes one row per non-empty
    ''' category except fundamentação, plus a separate "Alterado RTP" row when any fundamentação
    ''' changed.
    ''' </summary>
    Private Shared Sub SaveLogsMedidasV2(medidasOriginal As List(Of DL54_ProcessoMedidas), medidasAlteradas As List(Of DL54_ProcessoMedidas), processo As DL54_Processo, user As String, ip As String)
        Dim msgs As New List(Of String)
        Dim idsMedidas As IEnumerable(Of Integer), idsPropostas As New List(Of Integer), idsPropostasRemovidas As New List(Of Integer),
            idsDecisoes As New List(Of Integer), idsDecisoesRemovidas As New List(Of Integer)
        Dim idsFundamentacoes As New List(Of Integer)

        'medidas que deixaram de existir no processo
        For Each mRemovida In medidasOriginal.Where(Function(x As DL54_ProcessoMedidas) medidasAlteradas.Any(Function(z As DL54_ProcessoMedidas) x.IdMedida = z.IdMedida) = False)
            Dim idRemovida As Integer = mRemovida.IdMedida
            If mRemovida.Decidida Then
                idsDecisoesRemovidas.Add(idRemovida)
            ElseIf mRemovida.Proposta Then
                idsPropostasRemovidas.Add(idRemovida)
            End If
        Next

        For Each mNew In medidasAlteradas
            Dim idMedida As Integer = mNew.IdMedida
            Dim mOriginal = medidasOriginal.Find(Function(x As DL54_ProcessoMedidas) x.IdMedida = idMedida)
            ' A new measure can enter both the proposals list and the decisions list.
            If mOriginal Is Nothing Then
                If mNew.Proposta Then idsPropostas.Add(idMedida)
                If mNew.Decidida Then idsDecisoes.Add(idMedida)
            Else
                ' The decision checks take priority over fundamentação. When the decided flag
                ' flips, a changed fundamentação on the same measure is not recorded. The texts
                ' are compared after Trim, so changes only in surrounding whitespace are ignored.
                If mNew.Decidida AndAlso mOriginal.Decidida = False Then
                    idsDecisoes.Add(idMedida)
                ElseIf mOriginal.Decidida AndAlso mNew.Decidida = False Then
                    idsDecisoesRemovidas.Add(idMedida)
                ElseIf Trim(mNew.Fundamentacao) <> Trim(mOriginal.Fundamentacao) Then
                    idsFundamentacoes.Add(idMedida)
                End If
                'povoar as listas para adicionar/remover medidas alteradas
                If mNew.Proposta AndAlso mOriginal.Proposta = False Then
                    idsPropostas.Add(idMedida)
                End If
                If mOriginal.Proposta AndAlso mNew.Proposta = False Then
                    idsPropostasRemovidas.Add(idMedida)
                End If

            End If
        Next
        ' Union removes duplicate ids, so each measure name is fetched only once.
        idsMedidas = idsPropostas.Union(idsPropostasRemovidas).Union(idsDecisoes).Union(idsDecisoesRemovidas).Union(idsFundamentacoes)

        If idsMedidas.Any = False Then
            Return
        End If

        ' Returns an id-to-name dictionary. Any id that is missing from it appears as an empty
        ' string in the joined lists below.
        Dim medidasBD = DL54_MedidasService.GetNomesMedidas(idsMedidas)
        AddDiffFromMedidasV2("Alterada sinalização: adicionadas medidas", idsPropostas, medidasBD, msgs)
        AddDiffFromMedidasV2("Alterada sinalização: removidas medidas", idsPropostasRemovidas, medidasBD, msgs)
        AddDiffFromMedidasV2("Alterada validação: adicionadas medidas", idsDecisoes, medidasBD, msgs)
        AddDiffFromMedidasV2("Alterada validação: removidas medidas", idsDecisoesRemovidas, medidasBD, msgs)

        ' Writes one row per non-empty category. SaveLogs does nothing when msgs is empty, for
        ' example when only fundamentação changed.
        SaveLogs(processo, msgs, user, ip)

        If idsFundamentacoes.Any Then
            ' For example, changed ids 3 and 7 with names A and B give "Alterado RTP: A;B".
            Dim sFundamentacoes = "Alterado RTP: " & String.Join(";", idsFundamentacoes.Select(Function(x As Integer) If(medidasBD.ContainsKey(x), medidasBD(x), "")))
            SaveLog(processo, sFundamentacoes, user, ip)
        End If
    End Sub

    ''' <summary>
    ''' Adds nothing when ids is Nothing or empty. For example, ids {4, 9} with names X and Y give
    ''' the line title followed by " (X;Y)".
    ''' </summary>
    Private Shared Sub AddDiffFromMedidasV2(title As String, ids As IEnumerable(Of Integer), medidasBD As Dictionary(Of Integer, String), ByRef diffs As List(Of String))
        If ids IsNot Nothing AndAlso ids.Any Then
            diffs.Add(title & " (" & String.Join(";", ids.Select(Function(x As Integer) If(medidasBD.ContainsKey(x), medidasBD(x), ""))) & ")")
        End If
    End Sub

    ''' <summary>
    ''' RTP compares its RTP responsáveis and no stages. PIT compares its PIT responsáveis and the
    ''' stages. PEI compares neither. Passing two empty lists makes the counts equal and Any false,
    ''' so no delta can be reported for that part.
    ''' </summary>
    Private Shared Sub SaveLogReports(dOriginal As DL54_DadosProcessoHelperService.DadosProcessoRaw, dAlterado As DL54_DadosProcessoHelperService.DadosProcessoRaw, user As String, ip As String)
        SaveLogReport(dAlterado.Processo, DL54_TipoQuestionario.RTP, dOriginal.Processo.RTP _
                      , dAlterado.Processo.RTP _
                      , dOriginal.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.RTP) _
                      , dAlterado.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.RTP) _
                      , dOriginal.Responsaveis.FindAll(Function(x) x.IdTipo = DL54_ResponsavelType.ResponsaveisImplementacaoMedidasRTP) _
                      , dAlterado.Responsaveis.FindAll(Function(x) x.IdTipo = DL54_ResponsavelType.ResponsaveisImplementacaoMedidasRTP) _
                      , New List(Of IdentOrmModel.DL54_Estagio) _
                      , New List(Of IdentOrmModel.DL54_Estagio) _
                      , user, ip)

        SaveLogReport(dAlterado.Processo, DL54_TipoQuestionario.PIT, dOriginal.Processo.PIT _
                      , dAlterado.Processo.PIT _
                      , dOriginal.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.PIT) _
                      , dAlterado.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.PIT) _
                      , dOriginal.Responsaveis.FindAll(Function(x) x.IdTipo = DL54_ResponsavelType.ResponsaveisImplementacaoMedidasPIT) _
                      , dAlterado.Responsaveis.FindAll(Function(x) x.IdTipo = DL54_ResponsavelType.ResponsaveisImplementacaoMedidasPIT) _
                      , dOriginal.Estagios _
                      , dAlterado.Estagios _
                      , user, ip)


        SaveLogReport(dAlterado.Processo, DL54_TipoQuestionario.PEI, dOriginal.Processo.PEI _
                      , dAlterado.Processo.PEI _
                      , dOriginal.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.PEI) _
                      , dAlterado.Questionarios.FirstOrDefault(Function(x) x.Tipo = DL54_TipoQuestionario.PEI) _
                      , New List(Of DL54_Responsavel) _
                      , New List(Of DL54_Responsavel) _
                      , New List(Of IdentOrmModel.DL54_Estagio) _
                      , New List(Of IdentOrmModel.DL54_Estagio) _
                      , user, ip)
    End Sub
    ''' <summary>
    ''' Logs nothing when the altered questionnaire is missing. This check runs before the removal
    ''' check, so a removed report with no altered questionnaire leaves no row. A missing original
    ''' is replaced by an empty DL54_QuestionarioRespostas.
    ''' </summary>
    Private Shared Sub SaveLogReport(processo As DL54_Processo, tipo As DL54_TipoQuestionario, _
                                     originalTemReport As Boolean, alteradoTemReport As Boolean, original As DL54_QuestionarioRespostas, _
                                     alterado As DL54_QuestionarioRespostas, originalResponsaveis As List(Of DL54_Responsavel), _
                                     alteradoResponsaveis As List(Of DL54_Responsavel), originalEstagios As List(Of IdentOrmModel.DL54_Estagio), _
                                     alteradoEstagios As List(Of IdentOrmModel.DL54_Estagio), user As String, ip As String)

        If alterado Is Nothing Then
            Return
        End If
        If original Is Nothing Then
            original = New DL54_QuestionarioRespostas
        End If
        Dim sTipo As String = tipo.ToString
        ' When the report flag is now False, only "Removido RTP", "Removido PIT" or "Removido PEI"
        ' is logged, and the content is not compared.
        If alteradoTemReport = False Then
            SaveLog(processo, "Removido " & sTipo, user, ip)
            Return
        End If
        Dim report As String
        Dim logs As New List(Of String)
        If (original.Data.Equals(alterado.Data) = False) Then
            logs.Add("Data da elaboração")
        End If

        ' A different count always counts as a change. With equal counts, a change means some
        ' altered responsável has no IsEqualTo match in the original. For example, original {A, B}
        ' and altered {A, C} is a change because C has no match.
        Dim temDeltaResponsaveis As Boolean = If(
            alteradoResponsaveis.Count = originalResponsaveis.Count,
            alteradoResponsaveis.Any(Function(x As DL54_Responsavel) originalResponsaveis.Any(Function(z As DL54_Responsavel) z.IsEqualTo(x)) = False), True)
        If temDeltaResponsaveis Then
            ' PEI passes empty lists and so never reaches this label.
            If tipo = DL54_TipoQuestionario.RTP Then
                logs.Add("Responsáveis pela implementação das medidas")
            ElseIf tipo = DL54_TipoQuestionario.PIT Then
                logs.Add("Responsáveis pela elaboração do PIT")
            End If
        End If

        ' Same rule as the responsáveis, applied to the stages and compared with IsEqualTo.
        Dim temDeltaEstagios As Boolean = If(
            alteradoEstagios.Count = originalEstagios.Count,
            alteradoEstagios.Any(Function(x As IdentOrmModel.DL54_Estagio) originalEstagios.Any(Function(z As IdentOrmModel.DL54_Estagio) z.IsEqualTo(x)) = False), True)
        If temDeltaEstagios Then
            ' The label is the stages section name from the default PIT questionnaire.
            logs.Add(DefaultQuestionarioPIT.SeccaoEstagios.NomeSeccao)
        End If

        'QUESTIONARIO
        Dim diffs = DiffsReport(original, alterado)
        If diffs.Any Then
            logs.AddRange(diffs)
        End If

        ' All detected differences go into a single row joined with ";". For example, "Alterado
        ' RTP: Data da elaboração;Responsáveis pela implementação das medidas".
        If logs.Any Then
            report = String.Format("Alterado {0}: {1}", sTipo, String.Join(";", logs))
            SaveLog(processo, report, user, ip)
        End If
    End Sub
    ''' <summary>
    ''' Returns one message per questionnaire section that has changed questions. The changed keys
    ''' are those answered in only one of the two sets, plus shared keys whose answer lists differ.
    ''' The keys are then resolved to questions of the default questionnaire for the altered
    ''' report's year and type.
    ''' </summary>
    Private Shared Function DiffsReport(reportOriginal As DL54_QuestionarioRespostas, reportAlterado As DL54_QuestionarioRespostas) As List(Of String)
        Dim messages As New List(Of String)
        If reportOriginal Is Nothing AndAlso reportAlterado Is Nothing Then Return messages
        If reportOriginal Is Nothing Then reportOriginal = New DL54_QuestionarioRespostas
        If reportAlterado Is Nothing Then reportAlterado = New DL54_QuestionarioRespostas

        'apanhar diferenças de perguntas (entre original e alterado)
        Dim keysComDiff As List(Of String)
        ' This is the symmetric difference of the answer keys: questions answered only before, or
        ' only after.
        keysComDiff = reportOriginal.Respostas.Keys.Except(reportAlterado.Respostas.Keys).Concat(reportAlterado.Respostas.Keys.Except(reportOriginal.Respostas.Keys)).ToList

        'considerar adicionalmente se uma pergunta respondida é DIFERENTE no objeto inicial
        Dim alteradasInic = From x In reportAlterado.Respostas
                    Where keysComDiff.Contains(x.Key) = False
        For Each kvp In alteradasInic
            Dim key = kvp.Key
            Dim lstRespostas = kvp.Value
            ' Keys reaching this point exist in both answer sets, since the symmetric difference
            ' was excluded, so the indexer lookup finds the key. A question counts as changed when
            ' the number of answers differs or any original answer differs from the altered answer
            ' at the same position in either trimmed text value.
            Dim lstOriginal = reportOriginal.Respostas(key)
            Dim desigual As Boolean = lstOriginal.Count <> lstRespostas.Count OrElse lstOriginal.Where(Function(x, i) (Trim(x.ValorText) = Trim(lstRespostas(i).ValorText) AndAlso Trim(x.ValorTextoLivre) = Trim(lstRespostas(i).ValorTextoLivre)) = False).Any
            If desigual Then
                keysComDiff.Add(key)
            End If
        Next

        ' The PEI yes/no question of the PIT section is excluded, so changing it alone produces no
        ' message.
        Dim value = DefaultQuestionarioPEI.SeccaoPIT.IDperguntaSimNao
        If keysComDiff.Contains(value) Then keysComDiff.Remove(value)

        ' Returning here skips the questionnaire lookup when nothing differs.
        If keysComDiff.Any = False Then Return messages

        ' The default questionnaire is chosen from the altered report's AnoLetivo and Tipo, not
        ' the original's.
        Dim defaultAlterado = DL54_QuestionarioService.GetQuestionarioDefault(reportAlterado.AnoLetivo, reportAlterado.Tipo)

        defaultAlterado.UpdateNomeSeccaoPerguntas()
        Dim perguntasComDiff As List(Of QPergunta)
        perguntasComDiff = defaultAlterado.GetPerguntas(keysComDiff)

        'agrupar por seccao
        For Each gg In perguntasComDiff.GroupBy(Function(x) x.Seccao).OrderBy(Function(x) x.First.Ordem)
            Dim nome = gg.First.Seccao
            Dim detalhe = String.Join(",", gg.Where(Function(x) String.IsNullOrEmpty(x.Texto) = False).Select(Function(x) x.Texto))
            If String.IsNullOrEmpty(nome) = False AndAlso String.IsNullOrEmpty(detalhe) = False Then
                nome &= ": "
            End If
            messages.Add(nome & detalhe)
        Next

        Return messages
    End Function

    ''' <summary>
    ''' Does nothing for Nothing or an empty list. Otherwise it builds one row per message, with the
    ''' same user/ip string on every row, and inserts them all in one call.
    ''' </summary>
    Private Shared Sub SaveLogs(proc As DL54_Processo, logs As List(Of String), user As String, ip As String)
        If logs Is Nothing OrElse logs.Any = False Then
            Return
        End If

        Dim userip As String = DL54_Service.BuildUserAndIp(user, ip)

        Dim registos = (From l In logs
                Select New DL54_ProcessoLog(proc.AnoLetivo, proc.IdAluno, proc.IdSinalizacao, proc.Id, l, userip)).ToArray()
        IdentDataConnection.Insert(Of DL54_ProcessoLog)(registos)
    End Sub


    ''' <summary>
    ''' Takes the year, student, sinalização and processo ids from the processo and writes a single
    ''' row.
    ''' </summary>
    Private Shared Sub SaveLog(processo As DL54_Processo, descricao As String, user As String, ip As String)
        SaveLog(processo.AnoLetivo, processo.IdAluno, processo.IdSinalizacao, processo.Id, descricao, user, ip)
    End Sub

    ''' <summary>
    ''' Every single-row write ends here, with user and ip combined by DL54_Service.BuildUserAndIp.
    ''' </summary>
    Private Shared Sub SaveLog(anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, descricao As String, user As String, ip As String)
        Dim l = New DL54_ProcessoLog(anoLetivo, idAluno, idSinalizacao, idProcesso, descricao, DL54_Service.BuildUserAndIp(user, ip))
        IdentDataConnection.Insert(Of DL54_ProcessoLog)(l)
    End Sub
#End Region

End Class
