' Copies special-education processes from one school year into another. GetAlunosParaImportar
' builds the list of candidates from the source year. It leaves out the given students and marks
' those whose class has validated submeasures. Importar then reloads each chosen process, maps its
' measures onto the target year's measures and drops plan types the mapped measures no longer
' allow. It resets ids, year and approval fields before saving. DL54_ImportResult sorts each item
' into an outcome list, and notifications and log entries go out only for items that were saved.
Imports System.Data
Imports InovarDal.IdentOrmModel
Imports InovarDal.IdentDataConnection
Imports InovarServices
Imports InovarMais.Core.Extensions.Collections

Partial Public Class DL54_ImportService

    ''' <summary>
    ''' Outcome of one Importar run. The adapted list is filled before saving, so an adapted item
    ''' whose save fails is listed there but not in Importados.
    ''' </summary>
    Public Class DL54_ImportResult
        Public Property TotalAImportar As Integer
        Public Property Importados As List(Of DL54_ProcessoParaImportar)
        Public Property NaoImportadosPorFaltaMedidas As List(Of DL54_ProcessoParaImportar)
        Public Property ImportadosComAdaptacoesPorFaltaMedidas As List(Of DL54_ProcessoParaImportar)

        Sub New(totalAImportar As Integer)
            Importados = New List(Of DL54_ProcessoParaImportar)
            NaoImportadosPorFaltaMedidas = New List(Of DL54_ProcessoParaImportar)
            ImportadosComAdaptacoesPorFaltaMedidas = New List(Of DL54_ProcessoParaImportar)
            Me.TotalAImportar = totalAImportar
        End Sub

        ''' <summary>
        ''' Builds the summary text: always the count line, such as "Registos importados: 3 de 5.",
        ''' then an adapted section and a not-imported section only when they have entries, one
        ''' "number name" line per item.
        ''' </summary>
        Public Function GetAsString() As String
            Dim msg As String = String.Format("Registos importados: {0} de {1}.", Importados.Count, TotalAImportar) & Environment.NewLine
            If ImportadosComAdaptacoesPorFaltaMedidas.Any Then
                msg &= Environment.NewLine & "Os seguintes registos foram adaptados à configuração atual de medidas:" & Environment.NewLine
                msg &= String.Join(Environment.NewLine, ImportadosComAdaptacoesPorFaltaMedidas.Select(Function(x) x.NumeroProcesso.ToString & " " & x.NomeAluno))
            End If
            If NaoImportadosPorFaltaMedidas.Any Then
                msg &= Environment.NewLine & "Os seguintes registos não foram importados devido à configuração atual de medidas:" & Environment.NewLine
                msg &= String.Join(Environment.NewLine, NaoImportadosPorFaltaMedidas.Select(Function(x) x.NumeroProcesso.ToString & " " & x.NomeAluno))
            End If

            Return msg
        End Function

    End Class

    ''' <summary>
    ''' Items are handled one by one and saved separately, so a failure on one item does not stop
    ''' the rest.
    ''' </summary>
    Public Shared Function Importar(fromAnoLetivo As Int32, toAnoLetivo As Int32, toImport As List(Of DL54_ProcessoParaImportar),
                                    idProfessor As Int32, idUtilizador As Int32, user As String, ip As String) As DL54_ImportResult
        Dim results = New DL54_ImportResult(0)
        ' Null or empty input returns a result with a total of 0 and empty lists, and nothing is
        ' notified or logged.
        If toImport Is Nothing OrElse Not toImport.Any Then Return results

        results.TotalAImportar = toImport.Count

        ' Keyed by source-year measure id, with values being target-year measures, as
        ' GetMedidasComIdsCorrectos reads it; the lookup below re-indexes them by target id for
        ' the state check.
        Dim dicMedidasTo = GetDicMedidas(fromAnoLetivo, toAnoLetivo)
        Dim medidasToLkp = dicMedidasTo.Values.ToLookup(Function(x) x.Id)
        Dim dicSubMedidasToIdByKey = DL54_AcomodacoesService.GetDicSubMedidasFromTo(fromAnoLetivo, toAnoLetivo)

        ' Class data is needed only for submeasure import, so it is loaded once for both years and
        ' only for those students.
        Dim idsAlunos = toImport.Where(Function(x) x.ImportarSubMedidas).Select(Function(x) x.Processo.IdAluno).Distinct.ToList
        Dim dicTurmasAlunosFrom = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, fromAnoLetivo)
        Dim dicTurmasAlunosTo = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, toAnoLetivo)

        For Each item In toImport
            Dim idProcessoFrom As Int32 = item.Processo.Id
            Dim idAlunoFrom As Int32 = item.Processo.IdAluno
            Dim importarRTP As Boolean = item.ImportarRTP
            Dim importarPEI As Boolean = item.ImportarPEI
            Dim importarPIT As Boolean = item.ImportarPIT
            Dim result = DL54_DadosProcessoHelperService.GetDadosProcessoComSubMedidas(idProcessoFrom, idAlunoFrom, fromAnoLetivo, importarRTP, importarPEI, importarPIT)

            ' Items without a signal or process are skipped silently and appear in no result list.
            If result.Sinalizacao Is Nothing Then Continue For
            If result.Processo Is Nothing Then Continue For
            Dim medidasNovas = GetMedidasComIdsCorrectos(result.Medidas, dicMedidasTo)
            If Not medidasNovas.HasItems Then
                results.NaoImportadosPorFaltaMedidas.Add(item)
                Continue For
            ElseIf Not result.Medidas.All(Function(x) medidasNovas.Any(Function(z) z.IdMedida = x.IdMedida)) Then
                ' Finds which of RTP/PEI/PIT the remaining measures still allow. For each one not
                ' allowed, its questionnaires are removed and its import flag is cleared.
                Dim estadoProcessoMedidas = DL54_Service.VerificaEstadoProcessoMedidas(toAnoLetivo, medidasNovas, medidasToLkp)
                If Not estadoProcessoMedidas.RTP Then
                    result.Questionarios.RemoveAll(Function(x) x.Tipo = DL54_TipoQuestionario.RTP)
                    importarRTP = False
                End If
                If Not estadoProcessoMedidas.PEI Then
                    result.Questionarios.RemoveAll(Function(x) x.Tipo = DL54_TipoQuestionario.PEI)
                    importarPEI = False
                End If
                If Not estadoProcessoMedidas.PIT Then
                    result.Questionarios.RemoveAll(Function(x) x.Tipo = DL54_TipoQuestionario.PIT)
                    importarPIT = False
                End If
                ' With no questionnaire left the item is not imported. Otherwise, if any flag
                ' changed (for example RTP and PEI requested but PEI not allowed), it is listed as
                ' adapted and still saved.
                If Not result.Questionarios.Any Then
                    results.NaoImportadosPorFaltaMedidas.Add(item)
                    Continue For
                ElseIf item.ImportarRTP <> importarRTP OrElse item.ImportarPEI <> importarPEI OrElse item.ImportarPIT <> importarPIT Then
                    results.ImportadosComAdaptacoesPorFaltaMedidas.Add(item)
                End If
            End If

            'Tudo sinalizado válido, inserimos as medidas novas
            result.Medidas = medidasNovas

            ' Submeasures and their justifications are copied using the student's class in both
            ' years.
            If item.ImportarSubMedidas Then
                Dim turmaAlunoFrom = dicTurmasAlunosFrom.Try(idAlunoFrom)
                Dim turmaAlunoTo = dicTurmasAlunosTo.Try(idAlunoFrom)
                DL54_ImportService.SetSubMedidasAndFundamentacoes(result, toAnoLetivo, turmaAlunoFrom, turmaAlunoTo, dicSubMedidasToIdByKey)
            End If

            ' Ids are cleared first; the assignments below then give the copy the target year, the
            ' importing teacher/user and today's date.
            result.ResetAllIds()

            result.Sinalizacao.AnoLetivo = toAnoLetivo
            result.Sinalizacao.IdProfessor = idProfessor
            result.Sinalizacao.IdUtilizador = idUtilizador
            result.Sinalizacao.Data = Now.Date

            result.Processo.AnoLetivo = toAnoLetivo
            ' Homologation and guardian approval are not carried over, so the copied process
            ' starts without them.
            result.Processo.Homologacao = Nothing
            result.Processo.RTPAprovadoPorEE = Nothing
            result.Processo.RTPAprovadoPorEEData = Nothing
            ' Flags reflect the possibly reduced selection. Class reduction follows RTP and NSE
            ' follows PEI, so each is cleared when its plan is not imported.
            result.Processo.RTP = importarRTP
            result.Processo.PEI = importarPEI
            result.Processo.PIT = importarPIT
            If Not importarRTP Then result.Processo.RTP_ReduzTurma = False
            If Not importarPEI Then result.Processo.NSE = False

            For Each questionario In result.Questionarios
                questionario.Data = Nothing
            Next

            ' Only successful saves count as imported.
            Dim success = DL54_DadosProcessoHelperService.TrySaveDadosProcesso(result, True, user, ip)
            If success Then
                results.Importados.Add(item)
            End If
        Next

        ' Notification and logging run once for the whole batch of saved items.
        If results.Importados.Any Then
            DL54_NotificationService.NotifySinalizacoes(results.Importados, idUtilizador)
            DL54_ProcessoLogService.SinalizacoesCriadasByImportacao(toAnoLetivo, results.Importados, user, ip)
        End If

        Return results

    End Function

    ''' <summary>
    ''' Keeps only measures with a target-year mapping. It clears Id and swaps in the target measure
    ''' id, for example IdMedida 12 mapped to a target measure with Id 40 becomes 40. The input
    ''' objects are changed in place, and unmapped measures are dropped.
    ''' </summary>
    Private Shared Function GetMedidasComIdsCorrectos(medidasProcesso As List(Of DL54_ProcessoMedidas), dicMedidas As Dictionary(Of Int32, DL54_Medida)) As List(Of DL54_ProcessoMedidas)
        Dim lst As New List(Of DL54_ProcessoMedidas)

        For Each m In medidasProcesso
            If Not dicMedidas.ContainsKey(m.IdMedida) Then Continue For
            m.Id = Nothing
            m.IdMedida = dicMedidas(m.IdMedida).Id
            lst.Add(m)
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Lists source-year processes that can be imported into the target year under the given
    ''' filter, excluding the given students.
    ''' </summary>
    Public Shared Function GetAlunosParaImportar(anoLetivoFrom As Int32, anoLetivoTo As Int32, filtro As ProcessoTipoFiltroEnum, idsAlunosIgnorar As List(Of Int32)) As List(Of DL54_ProcessoParaImportar)
        Dim results As List(Of DL54_ProcessoParaImportar) = New List(Of DL54_ProcessoParaImportar)

        Dim dados As List(Of DL54_ProcessoAlunoTurma) = DL54_Service.GetProcessosComTurma(anoLetivoFrom, anoLetivoTo, filtro)
        If dados Is Nothing OrElse Not dados.Any Then Return results

        ' A null ignore list is replaced by an empty one, so RemoveAll removes nothing.
        If idsAlunosIgnorar Is Nothing OrElse Not idsAlunosIgnorar.Any Then idsAlunosIgnorar = New List(Of Int32)
        dados.RemoveAll(Function(x) idsAlunosIgnorar.Contains(x.Processo.IdAluno))

        Dim idsAlunos = dados.Select(Function(x) x.Processo.IdAluno).Distinct.ToList()
        ' Classes are taken from the source year. TemSubMedidas is computed only when the student
        ' has a class with DadosTurma; otherwise it keeps its default.
        Dim dicTurmas = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, anoLetivoFrom)

        ' One connection is shared by all GetTemSubMedidasValidadas calls in the loop.
        Using cn As IDbConnection = DBFactory.OpenDbConnection()
            For Each d In dados
                Dim processoParaImportar = New DL54_ProcessoParaImportar(d.Processo, d.DadosTurma, d.NomeAluno, d.NumeroProcesso)
                processoParaImportar.Estado = DL54_Service.GetEstadoProcesso(d.Processo.Homologacao, d.Processo.RTPAprovadoPorEE)

                Dim idAluno = d.Processo.IdAluno
                If (dicTurmas.ContainsKey(idAluno)) Then
                    Dim t = dicTurmas(idAluno)
                    If (t.DadosTurma IsNot Nothing) Then
                        Dim aplicacao As Int32 = t.DadosTurma.Aplicacao
                        processoParaImportar.TemSubMedidas = DL54_Service.GetTemSubMedidasValidadas(cn, idAluno, anoLetivoFrom, t.DadosTurma.IdTurma, aplicacao)
                    End If
                End If

                results.Add(processoParaImportar)
            Next
        End Using

        Return results
    End Function

End Class
