' Saves and reads the accommodation records (DL54_AcomodacaoAluno rows) that tie a student, school
' year, enrolment and subject to an accommodation, and builds summaries of them for editing
' screens and management listings. Saves go through SaveAndLogAcomodacoesAluno, which removes rows
' flagged as deleted, saves the rest and writes logs. After that, CheckEstadoProcesso or
' AtualizaMedidasPelasSubMedidasEMAEI work out the student's measures again from the stored rows
' and push them into the student's DL54 process. Because that step queries the database rather
' than the input, the save must come first. Read paths load rows by enrolment, student and year,
' class or subject, map accommodation ids to measure ids through GetIdsMedidasByIdsAcomodacoes,
' and group by origin application and subject/group so that subject names are looked up per
' application.
Imports InovarMais.Core.Shared
Imports ServiceStack.OrmLite
Imports InovarServices
Imports InovarServices.Extensions
Imports InovarServices.EnsinoBasico
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarDal
Imports InovarDal.IdentOrmModel

Partial Public Class DL54_AcomodacoesAlunoService

#Region "Nomes"

    ''' <summary>
    ''' Loads the student's rows for the year, keeping only accommodations whose measure is in
    ''' idsMedidas. It then maps each measure id to the distinct subject names that carry it. A null
    ''' or empty idsMedidas gives an empty dictionary and no query is run.
    ''' </summary>
    Public Shared Function GetNomeDisciplinasMedidas(ByVal anoLetivo As Integer, ByVal idAluno As Integer, idsMedidas As List(Of Integer)) As Dictionary(Of Integer, List(Of String))

        Dim acomodacoesAluno = GetAcomodacoesAlunoAnoLetivo(idAluno, anoLetivo, idsMedidas)

        Return GetNomeDisciplinasMedidas(acomodacoesAluno)

    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Wraps each flat DL54_AlunoAcomodacoes item for one subject as its own group holding a single
    ''' sub-measure built from the shared dados, then passes the groups to the grouped overload.
    ''' Null or empty input returns Nenhum and nothing is saved.
    ''' </summary>
    Public Shared Function SaveAcomodacoesAlunoAndCheckEstadoProcesso(ByVal idProfessor As Integer,
                                                                      ByVal idUtilizador As Integer,
                                                                      ByVal dados As DadosAlunoDisciplina,
                                                                      ByVal toSave As IEnumerable(Of DL54_AlunoAcomodacoes),
                                                                      ByVal fundamentacao As String,
                                                                      ByVal estrategias As String,
                                                                      ByVal user As String,
                                                                      ByVal ip As String,
                                                                      idUser As Integer) _
                                                                      As DL54_ResultadoGravacaoAcomodacoes

        If toSave Is Nothing OrElse Not toSave.Any Then Return New DL54_ResultadoGravacaoAcomodacoes(DL54_TipoResultadoGravacaoAcomodacoes.Nenhum)

        ' Each sub-measure keeps the item's Id and Deleted flag, so SaveAndLogAcomodacoesAluno can
        ' tell stored rows to remove from rows to save.
        Dim convertedSave = (From s In toSave
                             Let c = s.Acomodacao
                             Select New DL54_SubMedidasAlunoDisciplina(c, New List(Of DL54_Sub_MedidaAlunoDisciplina)(
                                                                         {New DL54_Sub_MedidaAlunoDisciplina(s.Id, s.Acomodacao.Id,
                                                                                                             s.IdProfessor, s.Data,
                                                                                                             dados, s.Deleted,
                                                                                                             s.CreatedOn, s.CreatedBy)}))).ToList()

        Return SaveAcomodacoesAlunoAndCheckEstadoProcesso(idProfessor, idUtilizador, convertedSave,
                                                          fundamentacao, estrategias, user, ip, idUser)

    End Function

    ''' <summary>
    ''' Saves and logs every group, then reassesses the process once, for the student and year of
    ''' the first sub-measure of the first group. If the input is empty or that first group has no
    ''' sub-measures, it returns Nenhum before anything is saved, even when later groups hold
    ''' sub-measures.
    ''' </summary>
    Public Shared Function SaveAcomodacoesAlunoAndCheckEstadoProcesso(ByVal idProfessor As Integer,
                                                                      ByVal idUtilizador As Integer,
                                                                      ByVal toSave As IEnumerable(Of DL54_SubMedidasAlunoDisciplina),
                                                                      ByVal fundamentacao As String,
                                                                      ByVal estrategias As String,
                                                                      ByVal user As String,
                                                                      ByVal ip As String,
                                                                      idUser As Integer) _
                                                                      As DL54_ResultadoGravacaoAcomodacoes

        If toSave Is Nothing OrElse Not toSave.Any Then Return New DL54_ResultadoGravacaoAcomodacoes(DL54_TipoResultadoGravacaoAcomodacoes.Nenhum)

        Dim first = toSave.FirstOrDefault
        If first.AcomodacoesAlunosDisciplinas Is Nothing OrElse Not first.AcomodacoesAlunosDisciplinas.Any Then Return New DL54_ResultadoGravacaoAcomodacoes(DL54_TipoResultadoGravacaoAcomodacoes.Nenhum)

        ' Builds the single audit string from user and ip, passing 250 to BuildBySubSonic. The row
        ' save and the logs are stamped with this string, while the process step below still gets
        ' user and ip separately.
        Dim userAndIp As String = UtilService.BuildBySubSonic(user, ip, 250)

        SaveAndLogAcomodacoesAluno(toSave, userAndIp)

        ' Only the first sub-measure gives the student and year. If a call mixes several students,
        ' only the first student's process is reassessed.
        Dim dados = first.AcomodacoesAlunosDisciplinas.FirstOrDefault.DadosAlunoDisciplina

        Return CheckEstadoProcesso(dados.IdAluno, dados.AnoLetivo, idProfessor, idUtilizador, fundamentacao, estrategias, user, ip, idUser)

    End Function

    ''' <summary>
    ''' The EMAEI variant saves and logs like the overload above, then only refreshes measures on a
    ''' process that already exists. It never creates or deletes a process and reports no result.
    ''' </summary>
    Public Shared Sub SaveAcomodacoesAlunoAndAtualizaMedidasEMAEI(toSave As IEnumerable(Of DL54_SubMedidasAlunoDisciplina), user As String, ip As String, idUser As Integer)

        ' SaveAndLogAcomodacoesAluno handles an empty or null toSave itself. The checks below only
        ' guard the read of the first sub-measure, which may sit in any group.
        Dim userAndIp As String = UtilService.BuildBySubSonic(user, ip, 250)
        SaveAndLogAcomodacoesAluno(toSave, userAndIp)
        If toSave Is Nothing OrElse Not toSave.Any Then Return
        Dim first = toSave.SelectMany(Function(x) x.AcomodacoesAlunosDisciplinas).FirstOrDefault
        If first Is Nothing Then Return

        Dim dados = first.DadosAlunoDisciplina
        AtualizaMedidasPelasSubMedidasEMAEI(dados.IdAluno, dados.AnoLetivo, user, ip, idUser)

    End Sub

    ''' <summary>
    ''' Brings the student's DL54 process in line with the measures implied by the stored
    ''' accommodations. If a signalling exists and measures remain, they are added or updated and
    ''' the result is Gravou. If a signalling exists, no measures remain, it has a single process
    ''' and that process has no DL54_ProcessoMedidas rows, the signalling is deleted and the result
    ''' is GravouEliminouProcesso. If there is no signalling but there are measures, a signalling
    ''' and process are created and the result is GravouCriouProcesso. Every other case gives
    ''' Gravou.
    ''' </summary>
    Private Shared Function CheckEstadoProcesso(idAluno As Integer,
                                               anoLetivo As Integer,
                                               idProfessor As Integer,
                                               idUtilizador As Integer,
                                               ByVal fundamentacao As String,
                                               ByVal estrategias As String,
                                               ByVal user As String,
                                               ByVal ip As String,
                                               idUser As Integer) _
                                    As DL54_ResultadoGravacaoAcomodacoes

        ' A zero year or student cannot identify a process, so the result is Nenhum, which callers
        ' cannot tell apart from "nothing to save".
        If anoLetivo = 0 OrElse idAluno = 0 Then Return New DL54_ResultadoGravacaoAcomodacoes(DL54_TipoResultadoGravacaoAcomodacoes.Nenhum)
        Using db = DBFactory.OpenDbConnection()

            Dim idProcesso As Integer = 0
            Dim idSinalizacao As Integer = 0
            ' Only the first process returned for the year and student is used. If none is found,
            ' idProcesso and idSinalizacao stay 0 and the code takes the "no process yet" branch.
            Dim processo = DL54_Service.GetProcessosSimples(db, anoLetivo, idAluno).FirstOrDefault
            If processo IsNot Nothing Then
                idProcesso = processo.Id
                idSinalizacao = processo.IdSinalizacao
            End If

            ' This runs after the save, so it sees rows just written or removed. It opens its own
            ' connections rather than using db.
            Dim idsMedidas = GetIdsMedidasComAcomodacoes(idAluno, anoLetivo)
            Dim hasIdsMedidas = idsMedidas.Any

            'atualiza medidas do processo
            If idSinalizacao > 0 Then
                If hasIdsMedidas Then
                    DL54_Service.AddUpdateMedidasProcesso(db, idSinalizacao, idProcesso, idsMedidas, True, Nothing, user, True, idUser)
                Else
                    ' If another process shares this signalling, the signalling is kept even
                    ' though this student has no measures left.
                    Dim variosProcessos = db.Count(Of DL54_Processo)(Function(x) x.IdSinalizacao = idSinalizacao) > 1

                    If Not variosProcessos Then
                        ' Example: all accommodations were removed but the process still has 2
                        ' DL54_ProcessoMedidas rows, so nothing is deleted and the result falls
                        ' through to Gravou.
                        Dim semMedidas = db.Count(Of DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso) = 0

                        If semMedidas Then
                            ' Returns straight away with the deleted signalling's id instead of
                            ' the generic Gravou.
                            DL54_Service.DeleteSinalizacao(idSinalizacao, True, user, ip)
                            Return New DL54_ResultadoGravacaoAcomodacoes(DL54_TipoResultadoGravacaoAcomodacoes.GravouEliminouProcesso, idSinalizacao)
                        End If
                    End If
                End If

                'ainda não existe processo
            ElseIf hasIdsMedidas Then
                'cria processo
                Dim sinalizacao = DL54_Service.AddSinalizacaoEProcesso(db, idAluno, anoLetivo, Now, idProfessor, idUtilizador,
                                                                       idsMedidas, fundamentacao, estrategias, user, ip)
                ' The new process is filled from the caller's fundamentacao and estrategias, dated
                ' Now, and the result carries the id of the new signalling.
                Return New DL54_ResultadoGravacaoAcomodacoes(DL54_TipoResultadoGravacaoAcomodacoes.GravouCriouProcesso, sinalizacao.Id)
            End If

        End Using

        Return New DL54_ResultadoGravacaoAcomodacoes(DL54_TipoResultadoGravacaoAcomodacoes.Gravou)

    End Function

    ''' <summary>
    ''' Unlike CheckEstadoProcesso, this never creates or deletes a process and does nothing when no
    ''' measures remain. It also calls AddUpdateMedidasProcesso with a different set of flags:
    ''' Nothing and True swapped, and False instead of True in the eighth argument.
    ''' </summary>
    Private Shared Sub AtualizaMedidasPelasSubMedidasEMAEI(idAluno As Integer,
                                               anoLetivo As Integer,
                                               user As String,
                                               ip As String,
                                               idUser As Integer)


        If anoLetivo = 0 OrElse idAluno = 0 Then Return

        Using db = DBFactory.OpenDbConnection()

            Dim processo = DL54_Service.GetProcessosSimples(db, anoLetivo, idAluno).FirstOrDefault
            ' Needs an existing process with a non-zero signalling; otherwise there is nothing to
            ' update.
            If processo Is Nothing OrElse processo.IdSinalizacao = 0 Then Return
            Dim idsMedidas = GetIdsMedidasComAcomodacoes(idAluno, anoLetivo)
            Dim hasIdsMedidas = idsMedidas.Any
            If Not hasIdsMedidas Then Return
            DL54_Service.AddUpdateMedidasProcesso(db, processo.IdSinalizacao, processo.Id, idsMedidas, Nothing, True, user, False, idUser)

        End Using

    End Sub

    ''' <summary>
    ''' Flattens the sub-measures of all groups. Rows that are Deleted and have an Id above 0 are
    ''' removed by Id. Deleted entries with Id 0 were never stored and are just dropped. All
    ''' non-deleted entries go to SaveAll with the audit string.
    ''' </summary>
    Private Shared Sub SaveAndLogAcomodacoesAluno(toSave As IEnumerable(Of DL54_SubMedidasAlunoDisciplina), user As String)

        If toSave Is Nothing OrElse Not toSave.Any Then Return

        Dim subMedidas = toSave.SelectMany(Function(x) x.AcomodacoesAlunosDisciplinas)
        If subMedidas Is Nothing OrElse Not subMedidas.Any Then Return

        Dim toDelete = subMedidas.Where(Function(z) z.Deleted AndAlso z.Id > 0)
        Dim toChange = subMedidas.Where(Function(z) Not z.Deleted)

        Dim ops As List(Of DL54_AcomodacaoAluno) = AcomodacaoAlunoToBD(toDelete)
        Dim toS As List(Of DL54_AcomodacaoAluno) = AcomodacaoAlunoToBD(toChange)
        ' If nothing is left to delete or save, it returns before writing any logs.
        If Not ops.Any AndAlso Not toS.Any Then Return
        Using db = DBFactory.OpenDbConnection()
            ' Deletes run before saves, on the same connection.
            If ops.Any Then db.DeleteByIds(Of DL54_AcomodacaoAluno)(ops.Select(Function(x) x.Id))
            If toS.Any Then db.SaveAll(toS, user)
        End Using

        ' Logging gets the original grouped input, including deleted entries that had no row, and
        ' runs after the connection is closed.
        DL54_AcomodacoesAlunoLogService.SaveLogs(toSave, user)

    End Sub

#End Region

#Region "GET Acomodacoes Aluno"

    ''' <summary>
    ''' Same as the overload below, with no measure filter.
    ''' </summary>
    Public Shared Function GetAcomodacoesAlunoDisciplina(ByVal dados As DadosAlunoDisciplina, loadAll As Boolean) As List(Of DL54_AlunoAcomodacoes)
        Return GetAcomodacoesAlunoDisciplina(dados, loadAll, Nothing)
    End Function

    ''' <summary>
    ''' Builds the editable list of accommodations for one enrolment, application, subject, group
    ''' and subject type. With loadAll, LoadAtivas receives the year, the student's accommodation
    ''' ids and the optional idMedida. Without it, only the student's own accommodations are loaded.
    ''' Items the student has are filled in with the stored row's data.
    ''' </summary>
    Public Shared Function GetAcomodacoesAlunoDisciplina(ByVal dados As DadosAlunoDisciplina, loadAll As Boolean, idMedida As Integer?) As List(Of DL54_AlunoAcomodacoes)

        Dim toReturn As New List(Of DL54_AlunoAcomodacoes)

        Dim ac = GetAcomodacoesAluno(dados.IdMatricula, dados.AplicacaoOrigem, dados.Disciplina.Id,
                                     dados.Disciplina.IdGrupo, dados.Disciplina.IdTipo)

        Dim medidas As New List(Of DL54_Medida)

        If loadAll Then
            medidas = DL54_AcomodacoesService.LoadAtivas(dados.AnoLetivo, (From c In ac
                                                                          Select c.IdAcomodacao).Distinct.ToList, idMedida)
        Else
            medidas = DL54_AcomodacoesService.LoadByIds((From c In ac
                                                         Select c.IdAcomodacao).Distinct)
        End If

        ' A lookup returns an empty sequence for a missing key, so FirstOrDefault below gives
        ' Nothing when the student lacks that accommodation. If there are duplicate rows, only the
        ' first fills the item.
        Dim acHash = ac.ToLookup(Function(x) x.IdAcomodacao)

        For Each m In medidas

            Dim acomodacao = acHash(m.Id).FirstOrDefault

            ' An inactive accommodation is still listed when the student already has it, so stored
            ' data stays visible. An inactive one with no row is skipped.
            If Not m.Ativa AndAlso acomodacao Is Nothing Then Continue For

            Dim tmp As New DL54_AlunoAcomodacoes(m)

            If acomodacao IsNot Nothing Then
                tmp.Id = acomodacao.Id
                tmp.IdProfessor = acomodacao.IdProfessor
                tmp.Data = acomodacao.Data
                tmp.CreatedOn = acomodacao.CreatedOn
                tmp.CreatedBy = acomodacao.CreatedBy
            End If

            toReturn.Add(tmp)

        Next

        Return toReturn

    End Function

    Public Shared Function GetDisciplinasAlunoComAcomodacoesAnoLetivo(anoLetivo As Integer, idAluno As Integer) As List(Of DL54_AlunoAcomodacoesDisciplina)

        Dim acomodacoesAluno = GetAcomodacoesAlunoAnoLetivo(idAluno, anoLetivo)

        Return GetDisciplinasAlunoComAcomodacoes(acomodacoesAluno)

    End Function

    Public Shared Function GetDisciplinasAlunoComAcomodacoes(idMatricula As Integer, aplicacao As AppItem) As List(Of DL54_AlunoAcomodacoesDisciplina)

        Dim acomodacoesAluno = GetAcomodacoesAluno(idMatricula, aplicacao)

        Return GetDisciplinasAlunoComAcomodacoes(acomodacoesAluno)

    End Function

    ''' <summary>
    ''' Summarises the rows per origin application and per subject/group. Each summary holds
    ''' professor names, the oldest and latest Data, the count of distinct accommodations and the
    ''' distinct measure ids. Empty or null input gives an empty list.
    ''' </summary>
    Private Shared Function GetDisciplinasAlunoComAcomodacoes(acomodacoesAluno As List(Of DL54_AcomodacaoAluno)) As List(Of DL54_AlunoAcomodacoesDisciplina)

        Dim toReturn As New List(Of DL54_AlunoAcomodacoesDisciplina)
        If acomodacoesAluno Is Nothing OrElse Not acomodacoesAluno.Any Then Return toReturn
        Dim professores = (From y In acomodacoesAluno
                          Select y.IdProfessor).Distinct

        Dim dic = InovarServices.EnsinoBasico.UtilService.HashNomesProfessores(professores)
        ' Key 0 is removed so rows without a professor add no name.
        If dic.ContainsKey(0) Then dic.Remove(0)
        Dim mHash = GetIdsMedidasByIdsAcomodacoes((From c In acomodacoesAluno Select c.IdAcomodacao))

        ' Grouping by application comes first because subject names are resolved per application
        ' by HashNomesDisciplinas.
        For Each g In acomodacoesAluno.GroupBy(Function(x) x.AplicacaoOrigem)

            Dim idsDisciplinas = (From s In g
                                  Select s.IdDisciplina).Distinct

            Dim aplicacao = g.First.AplicacaoOrigem

            Dim disciplinas = DL54_Service_PorAplicacao.HashNomesDisciplinas(aplicacao, idsDisciplinas)

            For Each d In g.GroupBy(Function(x) New With {Key x.IdDisciplina, Key x.IdGrupo})

                ' Newest first, so first is the latest row. It supplies the subject name, the
                ' latest date and every DadosAlunoDisciplina field.
                Dim loadedTipos As IOrderedEnumerable(Of DL54_AcomodacaoAluno) = d.OrderByDescending(Function(x) x.Data)

                Dim first = loadedTipos.First
                Dim nomeDisciplina As String = ""

                If disciplinas.ContainsKey(first.IdDisciplina) Then
                    nomeDisciplina = disciplinas(first.IdDisciplina)
                    ' Only INTERNET adds the group suffix to the name. A subject not found in
                    ' disciplinas keeps an empty name.
                    If aplicacao = AppItem.INTERNET Then nomeDisciplina += UtilService.ConstroiGrupoOpcaoDisciplinar(first.IdGrupo, False)
                End If

                Dim nomes As New List(Of String)
                ' Professors missing from dic are skipped, so nomesProfessores can be an empty
                ' string.
                For Each idProf In loadedTipos.Distinct(Function(x) x.IdProfessor)
                    If dic.ContainsKey(idProf) Then nomes.Add(dic(idProf))
                Next

                Dim nomesProfessores As String = String.Join(",", nomes.ToArray)
                Dim oldest = d.Min(Function(x) x.Data)
                Dim latest = first.Data
                ' Example: rows for accommodations 5, 5 and 8 give totalTipos 2.
                Dim totalTipos As Integer = d.Select(Function(x) x.IdAcomodacao).Distinct.Count
                Dim disciplina As New DadosAlunoDisciplina(first.IdAluno, first.AnoLetivo, first.IdTurma, first.AplicacaoOrigem, first.IdMatricula, first.IdDisciplina, first.IdGrupo, first.IdTipoDisciplina, nomeDisciplina)

                ' The HashSet removes repeated measure ids. Accommodations with no mapped measure
                ' add nothing.
                Dim idsMedidasAlunasAcomodacao As New HashSet(Of Integer)

                For Each s In d
                    If Not mHash.ContainsKey(s.IdAcomodacao) Then Continue For
                    idsMedidasAlunasAcomodacao.Add(mHash(s.IdAcomodacao))
                Next

                Dim ac = New DL54_AlunoAcomodacoesDisciplina(disciplina, nomesProfessores, oldest, latest, totalTipos, idsMedidasAlunasAcomodacao.ToList)

                toReturn.Add(ac)

            Next

        Next

        Return toReturn

    End Function

    ''' <summary>
    ''' Maps each measure id to the distinct subject names where the student has one of its
    ''' accommodations, using the same naming as the summary above. Example: measure 3 reached
    ''' through two subjects gives two names. The same subject under two groups on INTERNET gives
    ''' two names, each with its group suffix. Unresolved subjects add one empty name.
    ''' </summary>
    Private Shared Function GetNomeDisciplinasMedidas(acomodacoesAluno As List(Of DL54_AcomodacaoAluno)) As Dictionary(Of Integer, List(Of String))

        Dim toReturn As New Dictionary(Of Integer, List(Of String))
        If acomodacoesAluno Is Nothing OrElse Not acomodacoesAluno.Any Then Return toReturn
        Dim mHash = GetIdsMedidasByIdsAcomodacoes((From c In acomodacoesAluno Select c.IdAcomodacao))

        For Each g In acomodacoesAluno.GroupBy(Function(x) x.AplicacaoOrigem)

            Dim idsDisciplinas = (From s In g
                                  Select s.IdDisciplina).Distinct

            Dim aplicacao = g.First.AplicacaoOrigem

            Dim disciplinas = DL54_Service_PorAplicacao.HashNomesDisciplinas(aplicacao, idsDisciplinas)

            For Each d In g.GroupBy(Function(x) New With {Key x.IdDisciplina, Key x.IdGrupo})

                Dim loadedTipos As IOrderedEnumerable(Of DL54_AcomodacaoAluno) = d.OrderByDescending(Function(x) x.Data)
                Dim first = loadedTipos.First
                Dim nomeDisciplina As String = ""
                If disciplinas.ContainsKey(first.IdDisciplina) Then
                    nomeDisciplina = disciplinas(first.IdDisciplina)
                    If aplicacao = AppItem.INTERNET Then nomeDisciplina += UtilService.ConstroiGrupoOpcaoDisciplinar(first.IdGrupo, False)
                End If

                For Each s In d
                    If Not mHash.ContainsKey(s.IdAcomodacao) Then Continue For
                    Dim idMedida As Integer = mHash(s.IdAcomodacao)
                    If toReturn.ContainsKey(idMedida) Then
                        ' List.Contains compares strings exactly, so a name is added only once per
                        ' measure.
                        If Not toReturn(idMedida).Contains(nomeDisciplina) Then toReturn(idMedida).Add(nomeDisciplina)
                    Else
                        toReturn(idMedida) = {nomeDisciplina}.ToList
                    End If
                Next

            Next

        Next

        Return toReturn

    End Function


#End Region

#Region "Filtros retornados"

    ''' <summary>
    ''' Returns the distinct measure ids behind every accommodation the student has in the year.
    ''' When there are none it returns an empty list, never Nothing, so callers can call Any
    ''' directly.
    ''' </summary>
    Private Shared Function GetIdsMedidasComAcomodacoes(idAluno As Integer, anoLetivo As Integer) As List(Of Integer)

        'Filtro por aluno
        Dim ids = GetIdsAcomodacoes(idAluno, anoLetivo)
        If ids Is Nothing OrElse Not ids.Any Then Return New List(Of Integer)
        Dim hash = GetIdsMedidasByIdsAcomodacoes(ids)
        If hash Is Nothing OrElse Not hash.Any Then Return New List(Of Integer)
        Return hash.Values.Distinct.ToList

    End Function

    Private Shared Function GetIdsAcomodacoes(idAluno As Integer, anoLetivo As Integer) As List(Of Integer)

        Using db = DBFactory.OpenDbConnection

            ' Only IdAcomodacao is selected, distinct, so each accommodation id comes back once
            ' whatever the number of subjects.
            Dim q = db.CreateExpression(Of DL54_AcomodacaoAluno)().
              SelectDistinct(Function(x) x.IdAcomodacao).
              Where(Function(w) w.IdAluno = idAluno AndAlso w.AnoLetivo = anoLetivo)

            Return db.SqlList(Of Integer)(q.ToSelectStatement)

        End Using

    End Function

    ''' <summary>
    ''' Raw SQL with a join is needed because the filter uses IdMedida, which is on DL54_Acomodacao
    ''' and not on the student row.
    ''' </summary>
    Private Shared Function GetAcomodacoesAlunoAnoLetivo(idAluno As Integer, anoLetivo As Integer, idsMedidas As List(Of Integer)) As List(Of DL54_AcomodacaoAluno)

        ' This guard also keeps ToCsv from producing an empty IN list.
        If idsMedidas Is Nothing OrElse Not idsMedidas.Any Then Return New List(Of DL54_AcomodacaoAluno)

        Using db = DBFactory.OpenDbConnection

            Dim strQ = $"SELECT * FROM DL54_AcomodacaoAluno acA " &
                $"JOIN DL54_Acomodacao ac on ac.Id = acA.IdAcomodacao " &
                $"WHERE aca.AnoLetivo = {anoLetivo} And aca.IdAluno = {idAluno} " &
                $"and ac.IdMedida in({idsMedidas.ToCsv});"
            Return db.SqlList(Of DL54_AcomodacaoAluno)(strQ)

        End Using

    End Function

    Public Shared Function GetAcomodacoesAlunoDisciplinas(idAluno As Integer, anoLetivo As Integer) As List(Of DL54_Sub_MedidaAlunoDisciplina)

        Dim acomodacoesAluno = GetAcomodacoesAlunoAnoLetivo(idAluno, anoLetivo)

        Return GetAcomodacoesAlunoDisciplinas(acomodacoesAluno)

    End Function

    ''' <summary>
    ''' Returns the student's sub-measures for the year from every enrolment except
    ''' idMatriculaToIgnore.
    ''' </summary>
    Public Shared Function GetAcomodacoesAlunoDisciplinasOrfas(idAluno As Integer, anoLetivo As Integer, idMatriculaToIgnore As Integer) As List(Of DL54_Sub_MedidaAlunoDisciplina)

        Dim acomodacoesAluno = GetAcomodacoesAlunoAnoLetivo(idAluno, anoLetivo, idMatriculaToIgnore)

        Return GetAcomodacoesAlunoDisciplinas(acomodacoesAluno)

    End Function

    ''' <summary>
    ''' Without idMatriculaToIgnore every row of the student for the year is returned. With it, rows
    ''' of that enrolment are excluded.
    ''' </summary>
    Private Shared Function GetAcomodacoesAlunoAnoLetivo(idAluno As Integer, anoLetivo As Integer, Optional idMatriculaToIgnore As Integer? = Nothing) As List(Of DL54_AcomodacaoAluno)
        If idMatriculaToIgnore.HasValue Then

            Dim idMatriculaIgnorar As Integer = idMatriculaToIgnore.Value
            Return (IdentDataConnection.Select(Of DL54_AcomodacaoAluno)(
                Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo AndAlso x.IdMatricula <> idMatriculaIgnorar))

        Else
            Return (IdentDataConnection.Select(Of DL54_AcomodacaoAluno)(
                Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo))

        End If
    End Function

    ''' <summary>
    ''' Returns every subject's rows for one enrolment within one origin application.
    ''' </summary>
    Private Shared Function GetAcomodacoesAluno(idMatricula As Integer, aplicacaoOrigem As Integer) As List(Of DL54_AcomodacaoAluno)

        Return IdentDataConnection.Select(Of DL54_AcomodacaoAluno)(
            Function(x) x.IdMatricula = idMatricula AndAlso x.AplicacaoOrigem = aplicacaoOrigem)

    End Function

    ''' <summary>
    ''' Matches all five keys, so the result holds one subject/group/type of one enrolment.
    ''' </summary>
    Private Shared Function GetAcomodacoesAluno(idMatricula As Integer, aplicacaoOrigem As Integer,
                                                idDisciplina As Integer, idGrupo As Integer, idTipoDisciplina As Integer) _
                                               As List(Of DL54_AcomodacaoAluno)

        Return IdentDataConnection.Select(Of DL54_AcomodacaoAluno)(
            Function(x) x.IdMatricula = idMatricula AndAlso x.AplicacaoOrigem = aplicacaoOrigem AndAlso
                        x.IdDisciplina = idDisciplina AndAlso x.IdGrupo = idGrupo AndAlso
                        x.IdTipoDisciplina = idTipoDisciplina)

    End Function

    Private Shared Function AcomodacaoAlunoToBD(dados As DadosAlunoDisciplina, source As IEnumerable(Of DL54_AlunoAcomodacoes)) As List(Of DL54_AcomodacaoAluno)

        Return (From s In source
                Select New DL54_AcomodacaoAluno(s.Id,
                                                dados.IdAluno, dados.AnoLetivo, dados.IdTurma,
                                                dados.AplicacaoOrigem, dados.IdMatricula,
                                                dados.Disciplina.Id, dados.Disciplina.IdGrupo, dados.Disciplina.IdTipo,
                                                s.IdProfessor, s.Acomodacao.Id, s.Data,
                                                s.CreatedOn, s.CreatedBy)).ToList
    End Function

    ''' <summary>
    ''' Copies each sub-measure onto a row. Deleted is not carried over, because the caller has
    ''' already split deletions from saves.
    ''' </summary>
    Private Shared Function AcomodacaoAlunoToBD(source As IEnumerable(Of DL54_Sub_MedidaAlunoDisciplina)) As List(Of DL54_AcomodacaoAluno)
        Return (From a In source
                Select New DL54_AcomodacaoAluno(a.Id, a.DadosAlunoDisciplina.IdAluno, a.DadosAlunoDisciplina.AnoLetivo,
                                               a.DadosAlunoDisciplina.IdTurma, a.DadosAlunoDisciplina.AplicacaoOrigem,
                                               a.DadosAlunoDisciplina.IdMatricula, a.DadosAlunoDisciplina.Disciplina.Id,
                                               a.DadosAlunoDisciplina.Disciplina.IdGrupo, a.DadosAlunoDisciplina.Disciplina.IdTipo,
                                               a.IdProfessor, a.IdAcomodacao, a.Data, a.CreatedOn, a.CreatedBy)).ToList
    End Function

#End Region

#Region "Listagens de gestão"

    ''' <summary>
    ''' Management listing of one student's accommodations within a class and application, across
    ''' all subjects.
    ''' </summary>
    Public Shared Function GetAcomodacoesTurmaAlunoDisciplinas(app As Integer, idTurma As Integer, idAluno As Integer) As List(Of AcomodacoesAlunosDisciplinas)

        Dim acAlunos As List(Of DL54_AcomodacaoAluno) = IdentDataConnection.Select(Of DL54_AcomodacaoAluno)(
            Function(x) x.AplicacaoOrigem = app AndAlso
                        x.IdTurma = idTurma AndAlso
                        x.IdAluno = idAluno)

        Return GetAcomodacoesTurmaAlunoDisciplinas(acAlunos)

    End Function

    ''' <summary>
    ''' Management listing of every student in a class with accommodations in one subject, group and
    ''' subject type.
    ''' </summary>
    Public Shared Function GetAcomodacoesTurmaDisciplinaAluno(app As Integer, idTurma As Integer, idDisciplina As Integer,
                                                              idGrupo As Integer, idTipoDisciplina As Integer) As List(Of AcomodacoesAlunosDisciplinas)

        Dim acAlunos As List(Of DL54_AcomodacaoAluno) = IdentDataConnection.Select(Of DL54_AcomodacaoAluno)(
            Function(x) x.AplicacaoOrigem = app AndAlso
                        x.IdTurma = idTurma AndAlso
                        x.IdDisciplina = idDisciplina AndAlso
                        x.IdGrupo = idGrupo AndAlso
                        x.IdTipoDisciplina = idTipoDisciplina)

        Return GetAcomodacoesTurmaAlunoDisciplinas(acAlunos)

    End Function

    ''' <summary>
    ''' Management listing of every accommodation row in a class for one application.
    ''' </summary>
    Public Shared Function GetAcomodacoesTurma(app As Integer, idTurma As Integer) As List(Of AcomodacoesAlunosDisciplinas)

        Dim acAlunos As List(Of DL54_AcomodacaoAluno) = IdentDataConnection.Select(Of DL54_AcomodacaoAluno)(
            Function(x) x.AplicacaoOrigem = app AndAlso
                        x.IdTurma = idTurma)

        Return GetAcomodacoesTurmaAlunoDisciplinas(acAlunos)

    End Function


    ''' <summary>
    ''' Builds one entry per accommodation returned by LoadByIds, whether active or not. Each entry
    ''' gets its parent measure's name and order and, for each subject/group/type, the distinct ids
    ''' of students who have it. Accommodations not returned by LoadByIds, or with no rows, are left
    ''' out.
    ''' </summary>
    Private Shared Function GetAcomodacoesTurmaAlunoDisciplinas(acAlunos As List(Of DL54_AcomodacaoAluno)) As List(Of AcomodacoesAlunosDisciplinas)

        Dim toReturn As New List(Of AcomodacoesAlunosDisciplinas)
        If Not acAlunos.HasItems Then Return toReturn

        Dim medidas = DL54_AcomodacoesService.LoadByIds(acAlunos.Select(Function(x) x.IdAcomodacao).Distinct)
        Dim acAluno = acAlunos.ToLookup(Function(x) x.IdAcomodacao)

        ' Names are keyed by IdMedidaParent. When a parent is missing, NomeMedida and OrdemMedida
        ' keep their defaults.
        Dim nomesMedidasH = DL54_MedidasService.GetNomeOrdemMedidasDictionary(medidas.Select(Function(x) x.IdMedidaParent))

        For Each medida In medidas

            Dim alunosDisciplinas As List(Of DL54_AcomodacaoAluno) = acAluno(medida.Id).ToList
            If Not alunosDisciplinas.Any Then Continue For
            Dim acAlunoDisciplina = alunosDisciplinas.First
            Dim am = New AcomodacoesAlunosDisciplinas

            am.Acomodacao = medida
            If nomesMedidasH.ContainsKey(medida.IdMedidaParent) Then
                Dim dadosMedida = nomesMedidasH(medida.IdMedidaParent)
                am.NomeMedida = dadosMedida.Descricao
                am.OrdemMedida = dadosMedida.Ordem
            End If
            am.DisciplinaAlunos = New List(Of DL54_DisciplinaIdsAlunos)

            For Each disciplina In alunosDisciplinas.GroupBy(Function(x) New With {Key x.IdDisciplina,
                                                                        Key x.IdGrupo, Key x.IdTipoDisciplina})

                ' Distinct ensures each student is listed once per subject, even with repeated
                ' rows.
                Dim idsAlunos As List(Of Integer) = disciplina.Select(Function(x) x.IdAluno).Distinct.ToList

                Dim disciplinaAlunos = New DL54_DisciplinaIdsAlunos(disciplina.Key.IdDisciplina, disciplina.Key.IdGrupo, disciplina.Key.IdTipoDisciplina, idsAlunos)

                am.DisciplinaAlunos.Add(disciplinaAlunos)

            Next

            toReturn.Add(am)

        Next

        Return toReturn

    End Function


#End Region

#Region "GET Alunos Acomodações"

    ''' <summary>
    ''' Lists the sub-measures of one enrolment within the given application, across all subjects.
    ''' </summary>
    Public Shared Function GetAcomodacoesAlunoDisciplinas(anoLetivo As Integer, idMatricula As Integer, app As AppItem) As List(Of DL54_Sub_MedidaAlunoDisciplina)

        Dim acAlunos As List(Of DL54_AcomodacaoAluno) = GetAcomodacoesAluno(idMatricula, app)
        Return GetAcomodacoesAlunoDisciplinas(acAlunos)

    End Function

    ''' <summary>
    ''' Turns each row into a sub-measure one to one. Deleted is set to False and the subject name
    ''' is left empty, because names are not resolved here.
    ''' </summary>
    Private Shared Function GetAcomodacoesAlunoDisciplinas(acAlunos As List(Of DL54_AcomodacaoAluno)) As List(Of DL54_Sub_MedidaAlunoDisciplina)

        Dim toReturn As New List(Of DL54_Sub_MedidaAlunoDisciplina)
        If Not acAlunos.HasItems Then Return toReturn
        For Each acAluno In acAlunos
            Dim d = New DadosAlunoDisciplina(acAluno.IdAluno, acAluno.AnoLetivo, acAluno.IdTurma,
                                             acAluno.AplicacaoOrigem, acAluno.IdMatricula, acAluno.IdDisciplina,
                                             acAluno.IdGrupo, acAluno.IdTipoDisciplina,
                                             "")
            Dim ag = New DL54_Sub_MedidaAlunoDisciplina(acAluno.Id, acAluno.IdAcomodacao,
                                                        acAluno.IdProfessor, acAluno.Data,
                                                        d, False, acAluno.CreatedOn, acAluno.CreatedBy)
            toReturn.Add(ag)

        Next

        Return toReturn

    End Function

#End Region

    ''' <summary>
    ''' Returns a fixed two-sentence notice, joined by Environment.NewLine, saying the sub-measures
    ''' come from importing the previous year's record and should be adjusted and saved.
    ''' </summary>
    Public Shared Function GetMessageSubmedidasImportadas() As String

        Dim msg As String =
        "As sub-medidas assinaladas e as razões invocadas para a sua necessidade resultam da importação do registo do ano passado." &
        Environment.NewLine &
        "Pelo exposto, devem ajustar-se e gravar-se."
        Return msg

    End Function

End Class
