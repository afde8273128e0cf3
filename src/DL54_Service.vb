' Manages DL54 sinalizações, the processos that hang from them and the medidas, responsáveis,
' estágios and questionários attached to each processo. Each sinalização owns one or more
' processos, and at most one of them is meant to be Ativo. AddRevisao copies the active processo
' into a new active one and deactivates the old; DeleteRevisao removes one and reactivates the
' newest survivor or deletes the sinalização. Writes go through IdentDataConnection and the
' DL54_DadosProcessoHelperService save, always stamped with the BuildUserAndIp string, and are
' followed by calls to DL54_ProcessoLogService and, for some paths, DL54_NotificationService.
' Reads rebuild DTOs from ORM rows plus student and turma lookups.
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
    ''' Returns the Id of the Ativo processo for the student in that school year as a single scalar;
    ''' the lookup filters only on Ativo, AnoLetivo and IdAluno.
    ''' </summary>
    Public Shared Function GetIdProcessoAtivo(idAluno As Integer, anoLectivo As Integer) As Integer
        Return IdentDataConnection.GetScalar(Of DL54_Processo, Integer)(Function(x) x.Id, Function(w) w.Ativo AndAlso w.AnoLetivo = anoLectivo AndAlso w.IdAluno = idAluno)
    End Function

    ''' <summary>
    ''' Ver também o metodo 'GetEstadoProcessoMedidas' que funciona apartir das medias decididas, em estados mais avançados do processo, 
    ''' não só validacao mas tb execução.
    ''' </summary>
    ''' <param name="idsMedidasAprovadas"></param>
    ''' <param name="dataHomologacao"></param>
    ''' <param name="aprovadoEE"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetEstadoProcesso(idsMedidasAprovadas As IEnumerable(Of Integer), _
                                                 dataHomologacao As Date?, _
                                                 aprovadoEE As Boolean?) As DL54_ProcessoEstado
        ' Derives the state from the approved medidas first. Nothing or an empty list means
        ' Submetido. A list made only of the Universais category id means Aceite with no
        ' homologation or EE answer needed, for example {Universais, Universais}. Any other id,
        ' such as {Universais, X}, defers to the homologation/EE overload below.
        If idsMedidasAprovadas Is Nothing OrElse Not idsMedidasAprovadas.Any Then Return DL54_ProcessoEstado.Submetido
        If idsMedidasAprovadas.All(Function(x) x = DL54_Medida_Categoria.Universais.Id) Then Return DL54_ProcessoEstado.Aceite
        Return GetEstadoProcesso(dataHomologacao, aprovadoEE)
    End Function

    Friend Shared Function GetEstadoProcesso(dataHomologacao As Date?, _
                                                 aprovadoEE As Boolean?) As DL54_ProcessoEstado
        ' Homologation wins over the EE answer: a homologation date gives Aceite even when
        ' aprovadoEE is False.
        If dataHomologacao.HasValue Then Return DL54_ProcessoEstado.Aceite

        ' With no homologation, a False EE answer gives Rejeitado and True gives Aceite. When
        ' neither value is set, the processo is still Submetido.
        If aprovadoEE.HasValue Then
            If Not aprovadoEE.Value Then Return DL54_ProcessoEstado.Rejeitado
            Return DL54_ProcessoEstado.Aceite
        End If

        Return DL54_ProcessoEstado.Submetido
    End Function

#Region "Revisoes"
    ''' <summary>
    ''' Copia todos os dados do processo mais recente, criando um processo novo com "revisao incrementada", o processo mais velho fica inativo
    ''' Não têm os dados dos relatórios.... Processos de revisão podem ser associados a um relatório....
    ''' </summary>
    ''' <param name="idSinalizacao"></param>
    ''' <returns> True se criou uma nova revisao. False se não conseguiu criar.
    ''' Pode dar o caso de o processo ter estado no estado de "Revisão" 
    ''' Neste caso não precisa de criar revisao... esta situação deveria ser capturda antes de chamar este metodo
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function AddRevisao(idSinalizacao As Integer, user As String, ip As String) As Boolean

        ' The copy source is the Ativo processo of the sinalização. A non-positive id means none
        ' was found, and False is returned without writing anything.
        Dim idProcesso = IdentDataConnection.GetScalar(Of DL54_Processo, Integer)(Function(x) x.Id, Function(w) w.IdSinalizacao = idSinalizacao AndAlso w.Ativo)
        If idProcesso <= 0 Then Return False
        ' Loads the processo together with its related data, including the sinalização and
        ' questionários that are used below. If either the processo or the sinalização is missing,
        ' it stops before changing anything.
        Dim dadosProcesso = DL54_DadosProcessoHelperService.GetDadosProcesso(idProcesso, True, True, True)
        If dadosProcesso.Processo Is Nothing OrElse dadosProcesso.Sinalizacao Is Nothing Then Return False
        'resetar os ids de todo o processo

        dadosProcesso.ResetAllIds()

        ' After the ids are reset, the copy is marked active and its homologation and EE approval
        ' fields are cleared, so the new revision again counts as Submetido for GetEstadoProcesso.
        dadosProcesso.Processo.Ativo = True
        dadosProcesso.Processo.Homologacao = Nothing
        dadosProcesso.Processo.RTPAprovadoPorEE = Nothing
        dadosProcesso.Processo.RTPAprovadoPorEEData = Nothing

        'no processo de revisao, limpar as datas associadas ao parecer do EE.... reset do processo para ficar pronto para ser enviado de novo para o EE...
        For Each questionario In dadosProcesso.Questionarios
            ' Each questionário date is cleared so the copied answers read as not yet given to the
            ' EE.
            questionario.Data = Nothing
        Next
        'Note: Como as medidas selectivas NÃO vão herdadas para a revisao, no processo de revisao não gera notificação das medidas selectivas.

        Dim result = DL54_DadosProcessoHelperService.TrySaveDadosProcesso(dadosProcesso, False, user, ip)

        ' The old processo is deactivated only after the copy has saved, so a failed save leaves
        ' the original as the active processo.
        If result Then
            Dim userIp = BuildUserAndIp(user, ip)

            'soft delete do processo para depois ser possível a reposição dos dados
            Dim processoParaInativar As New DL54_Processo With {.Ativo = False, .ModifiedBy = userIp, .ModifiedOn = Now}
            ' UpdateOnly writes just Ativo and the audit fields on the row with the old id. The
            ' rest of the old row stays as it was, which lets DeleteRevisao reactivate it later.
            IdentDataConnection.UpdateOnly(processoParaInativar, Function(x) New With {x.Ativo, x.ModifiedBy, x.ModifiedOn}, Function(z) z.Id = idProcesso)

            Dim p = dadosProcesso.Processo
            ' p.Id here is the Id of the newly saved copy, while idProcesso still holds the old
            ' one; the log records the new revision.
            DL54_ProcessoLogService.RevisaoCriada(dadosProcesso.Processo.CreatedOn, p.AnoLetivo, p.IdAluno, idSinalizacao, p.Id, user, ip)
        End If

        Return result
    End Function

    Public Shared Sub DeleteRevisao(idSinalizacao As Integer, idProcesso As Integer, user As String, ip As String)

        ' The audit string is built once and used when a surviving processo is reactivated below.
        Dim userIp = BuildUserAndIp(user, ip)

        Dim processo As DL54_Processo
        Dim foiApagadaSinalizacao = False
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            ' Reads the processo before deleting it because its AnoLetivo, IdAluno, IdSinalizacao
            ' and CreatedOn are needed for the log after the connection closes. An unknown id ends
            ' the method with nothing deleted or logged.
            processo = db.FirstOrDefault(Of DL54_Processo)(Function(x) x.Id = idProcesso)  'não há soft.. se o processo foi "mudado", (quando é criada uma revisao)
            If processo Is Nothing Then Return

            ' Deletion goes through the list overload, which opens its own connection. The query
            ' that follows therefore sees only the processos left after this delete.
            DeleteProcessos(New List(Of Integer) From {idProcesso})

            ' Every remaining processo of the sinalização, active or not, is loaded. An empty
            ' result means this was the last one.
            Dim processosGrupoSinalizacao = db.Where(Of DL54_Processo)(Function(x) x.IdSinalizacao = idSinalizacao)
            If Not processosGrupoSinalizacao.Any Then
                db.DeleteByIdParam(Of IdentOrmModel.DL54_Sinalizacao)(idSinalizacao) ' como  idSinalizacao é o campo Id da tabela DL54_Sinalizacao e apagou-se todos os processos, é seguro apagar a sinalizacao
                foiApagadaSinalizacao = True
            End If

            'se a sinalizacao não foi apagada, e já não há processos dela ativos, torna o mais recente ativo
            If Not foiApagadaSinalizacao AndAlso Not processosGrupoSinalizacao.Any(Function(x) x.Ativo) Then
                ' When none of the survivors is active, the one with the latest CreatedOn is
                ' reactivated. For example, deleting the active third revision of three makes the
                ' second revision active again. The list is known to be non-empty here, because
                ' the empty case deleted the sinalização above.
                Dim processoMaisRecente = processosGrupoSinalizacao.OrderByDescending(Function(x) x.CreatedOn).FirstOrDefault
                processoMaisRecente.Ativo = True
                db.Save(processoMaisRecente, userIp)
            End If
        End Using

        ' Exactly one log entry is written: the sinalização deletion when it was removed along
        ' with its last processo, otherwise the revision deletion.
        If foiApagadaSinalizacao Then
            'o processo hipotético, mesmo que não exista, é para ser registado que foi apagada a sinalizacao
            DL54_ProcessoLogService.SinalizacaoApagada(False, processo.AnoLetivo, processo.IdAluno, processo.IdSinalizacao, idProcesso, user, ip)
        Else
            DL54_ProcessoLogService.RevisaoEliminada(processo.CreatedOn, processo.AnoLetivo, processo.IdAluno, processo.IdSinalizacao, idProcesso, user, ip)
        End If


    End Sub

    Public Shared Function GetListaRevisoesDaSinalizacao(idSinalizacao As Integer) As List(Of DL54_RevisaoProcesso)
        ' Lists every processo of the sinalização, including inactive ones, newest first, with
        ' only Id, CreatedOn and Ativo filled from the query.
        Dim r = New List(Of DL54_RevisaoProcesso)

        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            Dim exp = db.CreateExpression(Of DL54_Processo)
            ' The projection limits the columns read into DL54_RevisaoProcesso, and the descending
            ' order is applied to the generated SQL.
            exp.Select(Function(x) New With {x.Id, x.CreatedOn, x.Ativo}).Where(Function(x) x.IdSinalizacao = idSinalizacao)
            'Note:Order by externo.
            exp.OrderByDescending(Function(x) x.CreatedOn)

            r = db.SqlList(Of DL54_RevisaoProcesso)(exp.ToSelectStatement)

        End Using

        Dim total = r.Count
        ' A sinalização with zero or one processo has no revisions, so Descricao is left unset.
        If total <= 1 Then Return r


        'Configurar a descrição
        For index = 0 To total - 1
            Dim revisao As DL54_RevisaoProcesso = r(index)
            ' Because the list is newest first, the last element is the oldest processo and is
            ' labelled "Inicial - ", and every other one is "Revisão de ". With three processos,
            ' indexes 0 and 1 get "Revisão de " plus their date and index 2 gets "Inicial - " plus
            ' its date.
            revisao.Descricao = If(index = total - 1, "Inicial - ", "Revisão de ") & revisao.CreatedOn.To_ddmmyyyy_ZeroPadded
        Next

        Return r
    End Function

    ''' <summary>
    ''' Valida um processo de revisão, o parametro 'id' pode ser um processo de revisão ou um processo inicial (neste caso tem que ser o ativo)
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CanDeleteSinalizacao(id As Integer, isAdmin As Boolean) As InovarServices.ValidationResult
        ' Here id is compared with IdSinalizacao, so it identifies the sinalização whose deletion
        ' is being checked. The checks run in order and return the first failure message.
        Using db = IdentDataConnection.DBFactory.OpenDbConnection

            ' More than one processo under the sinalização means a revision exists, which blocks
            ' deletion whatever the other data say.
            Dim temRevisoes = db.Count(Of DL54_Processo)(Function(x) x.IdSinalizacao = id) > 1
            If temRevisoes Then Return InovarServices.ValidationResult.NotValidResult("Este processo já tem revisões.")

            Dim processoInicial = db.FirstOrDefault(Of DL54_Processo)(Function(x) x.IdSinalizacao = id AndAlso x.Ativo = True)
            ' With no active processo there is nothing left to check, and deletion is allowed.
            If processoInicial Is Nothing Then Return InovarServices.ValidationResult.ValidResult()

            ' Sub-medidas are matched by the student and school year of the active processo, not
            ' by its id. Any DL54_AcomodacaoAluno row for that pair blocks deletion, even for an
            ' admin.
            Dim temSubMedidasAssociadas = db.Count(Of DL54_AcomodacaoAluno)(Function(x) x.IdAluno = processoInicial.IdAluno AndAlso x.AnoLetivo = processoInicial.AnoLetivo) > 0
            If temSubMedidasAssociadas Then Return InovarServices.ValidationResult.NotValidResult("Já existem sub-medidas associadas.")

            ' For admins this flag stays False and isAdmin is passed on as ignoraValidacaoMedidas,
            ' so decided medidas never block an admin.
            Dim temMedidasValidadas As Boolean = False
            'Hot fix.... GAV-1089 - Admin apaga tudo mesmo com medidas validadas.
            If Not isAdmin Then
                temMedidasValidadas = db.Count(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.IdProcesso = processoInicial.Id AndAlso x.Decidida) > 0
            End If

            ' Reports count as associated when any of the RTP, PEI or PIT flags is set on the
            ' active processo.
            Return CanDeleteRevisao(processoInicial.Homologacao, processoInicial.RTPAprovadoPorEE, _
                                     (processoInicial.RTP OrElse processoInicial.PEI OrElse processoInicial.PIT), temMedidasValidadas, _
                                     isAdmin)
        End Using
    End Function

    Public Shared Function CanDeleteRevisao(processo As DL54_ProcessoCompleto, ignoraValidacaoMedidas As Boolean) As InovarServices.ValidationResult
        ' Public entry for a processo DTO: it takes the report and validated-medidas flags already
        ' computed on the DTO instead of querying them.
        Return CanDeleteRevisao(processo.Homologacao, processo.RTPAprovadoPorEE, _
                                processo.TemRelatoriosAssociados, processo.TemMedidasValidadas, _
                                ignoraValidacaoMedidas)
    End Function

    Private Shared Function CanDeleteRevisao(dataHomologacao As Date?, aprovadoEE As Boolean?, temReportsAssociados As Boolean, temMedidasValidadas As Boolean, ignoraValidacaoMedidas As Boolean) As InovarServices.ValidationResult
        ' Checks run in a fixed order: homologation first, then the EE answer, then reports, and
        ' finally decided medidas unless ignoraValidacaoMedidas is set. Only the first failure is
        ' reported.
        If dataHomologacao.HasValue Then Return InovarServices.ValidationResult.NotValidResult("O processo já está homologado.")
        If aprovadoEE.HasValue Then Return InovarServices.ValidationResult.NotValidResult("O encarregado de educação já deu o seu parecer.")
        If temReportsAssociados Then Return InovarServices.ValidationResult.NotValidResult("Já foi associado um ou mais relatórios ao processo.")

        If ignoraValidacaoMedidas = False Then
            If temMedidasValidadas Then Return InovarServices.ValidationResult.NotValidResult("Já existem medidas validadas.")
        End If

        Return InovarServices.ValidationResult.ValidResult
    End Function
#End Region
#Region "Delete"

    ''' <summary>
    ''' Apaga a sinalização e todos os processos associados, acomodações, notificações e relatórios... SE forem de prr....
    ''' </summary>
    ''' <param name="idSinalizacao"></param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteSinalizacao(idSinalizacao As Integer, user As String, ip As String)
        ' The public entry always logs the deletion with byAcomodacoes False; the Friend overload
        ' lets internal callers pass True.
        DeleteSinalizacao(idSinalizacao, False, user, ip)
    End Sub

    Friend Shared Sub DeleteSinalizacao(idSinalizacao As Integer, byAcomodacoes As Boolean, user As String, ip As String)

        Dim sinalizacao As IdentOrmModel.DL54_Sinalizacao
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            ' A missing sinalização exits silently, with no deletion and no log.
            sinalizacao = db.FirstOrDefault(Of IdentOrmModel.DL54_Sinalizacao)(Function(x) x.Id = idSinalizacao)
            If sinalizacao Is Nothing Then Exit Sub

            ' The sinalização row is deleted first. Its processo ids are then read by
            ' IdSinalizacao on the same connection and passed to the DeleteProcessos overload that
            ' takes the open connection.
            db.Delete(sinalizacao)

            Dim selectIds = db.CreateExpression(Of DL54_Processo)()
            selectIds.SelectDistinct(Function(x) x.Id).Where(Function(x) x.IdSinalizacao = idSinalizacao)
            ' The ids are collected as a distinct list; every processo of the sinalização is
            ' included, active or not.
            Dim idsProcessos = db.SqlList(Of Integer)(selectIds.ToSelectStatement)
            DeleteProcessos(db, idsProcessos)
        End Using

        ' The log is written after the connection is disposed, using the sinalização object read
        ' earlier. It passes 0 as the processo id because the entry covers the whole sinalização.
        DL54_ProcessoLogService.SinalizacaoApagada(byAcomodacoes, sinalizacao.AnoLetivo, sinalizacao.IdAluno, sinalizacao.Id, 0, user, ip)
    End Sub

    Public Shared Sub DeleteProcessos(idsProcessos As List(Of Integer))
        ' An empty list returns before any connection is opened.
        If idsProcessos.Count = 0 Then Exit Sub

        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            DeleteProcessos(db, idsProcessos)
        End Using

    End Sub

#End Region

    Public Shared Function ExisteSinalizacao(idAluno As Integer, anoLetivo As Integer) As Boolean
        ' True when any sinalização exists for the student in that school year, whatever the state
        ' of its processos.
        Return IdentDataConnection.Any(Of IdentOrmModel.DL54_Sinalizacao)(Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo)
    End Function

#Region "Processo First Save"
    ''' <summary>
    ''' Creates a sinalização with its first processo and no initial medidas, passing Nothing and
    ''' empty texts. The returned DTO is rebuilt from the arguments plus the new Id.
    ''' </summary>
    Public Shared Function AddSinalizacaoEProcesso(anoLetivo As Integer, idAluno As Integer, idProfessor As Integer, idUserProposta As Integer, user As String, ip As String) As DL54_Sinalizacao
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            '' não faz validação de existir processo ou sinalização... parte do principio que tal foi validado anteriormente!
            Dim sinalizacao = AddSinalizacaoEProcesso(db, idAluno, anoLetivo, Now, idProfessor, idUserProposta, Nothing, "", "", user, ip)
            ' The DTO's date comes from a fresh call to Now, not from the value stored in the
            ' sinalização row.
            Return New DL54_Sinalizacao(sinalizacao.Id, anoLetivo, idAluno, Now, idProfessor, idUserProposta)
        End Using
    End Function

    Friend Shared Function AddSinalizacaoEProcesso(db As IDbConnection, _
                                                   idAluno As Integer, anoLetivo As Integer, _
                                                   dataSinalizacao As Date, idProfessorProposta As Integer, idUser As Integer, _
                                                   idsMedidasAdicionar As List(Of Integer), fundamentacao As String, estrategias As String, _
                                                   user As String, ip As String) As IdentOrmModel.DL54_Sinalizacao

        ' The order matters. The sinalização is saved first so its generated Id can be put on the
        ' processo, and the processo is saved before any medida so each medida row can point at
        ' its Id.
        Dim userAndIp = BuildUserAndIp(user, ip)

        Dim sinalizacao As New IdentOrmModel.DL54_Sinalizacao(0, idAluno, anoLetivo, dataSinalizacao, idProfessorProposta, idUser)
        db.Save(sinalizacao, userAndIp)

        ' The first processo of a sinalização is created active, so GetIdProcessoAtivo and
        ' AddRevisao can find it.
        Dim processo As New DL54_Processo(0, sinalizacao.Id, idAluno, anoLetivo, True)
        processo.Fundamentacao = fundamentacao
        processo.EstrategiasDificuldades = estrategias
        db.Save(processo, userAndIp)

        ' True only when a non-empty list of medida ids was supplied. The same flag drives both
        ' the medida inserts and the value logged by SinalizacaoCriada.
        Dim medidasIniciaisJaValidadas As Boolean = idsMedidasAdicionar IsNot Nothing AndAlso idsMedidasAdicionar.Any

        If medidasIniciaisJaValidadas Then
            ' Distinct stops a repeated id from creating two rows. Each medida is stored as
            ' Proposta True and Decidida False.
            For Each idMedida In idsMedidasAdicionar.Distinct
                AddMedidaProcesso(db, processo.Id, idMedida, True, False, userAndIp)
            Next
        End If

        'Notifica.... 
        DL54_NotificationService.NotifySinalizacao(sinalizacao.Id)

        'Log:
        DL54_ProcessoLogService.SinalizacaoCriada(medidasIniciaisJaValidadas, anoLetivo, idAluno, sinalizacao.Id, processo.Id, user, ip)

        ' The sinalização is returned after the notification and log calls have run.
        Return sinalizacao
    End Function


    Private Shared Sub AddMedidaProcesso(db As IDbConnection, idProcesso As Integer, idMedida As Integer, proposta As Boolean, decidida As Boolean, user As String)
        ' Writes one processo-medida link with the given Proposta and Decidida flags; the last
        ' argument is used as the audit string for the save.
        Dim p As New IdentOrmModel.DL54_ProcessoMedidas
        p.IdProcesso = idProcesso
        p.IdMedida = idMedida
        p.Proposta = proposta
        p.Decidida = decidida
        db.Save(p, user)
    End Sub
#End Region

    ''' <summary>
    ''' Same query with no extra filter, returning every active processo of the year and optionally
    ''' of one student.
    ''' </summary>
    Friend Shared Function GetProcessosSimples(db As IDbConnection, anoLetivo As Integer, idAluno As Integer?) As List(Of DL54_ProcessoSimples)
        Return GetProcessosSimples(db, anoLetivo, idAluno, ProcessoTipoFiltroEnum.Nenhum)
    End Function

    Friend Shared Function GetProcessosSimples(db As IDbConnection, anoLetivo As Integer, idAluno As Integer?, filtro As ProcessoTipoFiltroEnum) As List(Of DL54_ProcessoSimples)

        ' Only Ativo processos of the given school year are selected, with the columns needed by
        ' DL54_ProcessoSimples.
        Dim query = New JoinSqlBuilder(Of DL54_Processo, DL54_Processo)() _
                .Select(Of DL54_Processo)(Function(x) New _
                                    With {x.Id, _
                                            x.IdSinalizacao, _
                                            x.IdAluno, _
                                            x.RTP, _
                                            x.NSE, _
                                            x.PEI, _
                                            x.PIT, _
                                            x.RTPAprovadoPorEE, _
                                            x.Homologacao, _
                                            x.RTP_ReduzTurma}) _
                .Where(Of DL54_Processo)(Function(z) z.Ativo AndAlso z.AnoLetivo = anoLetivo)

        ' When idAluno is Nothing, all students of the year are returned.
        If idAluno.HasValue Then
            query.And(Of DL54_Processo)(Function(x) x.IdAluno = idAluno.Value)
        End If
        'apagaveis
        If filtro = ProcessoTipoFiltroEnum.ComRelatorios Then
            ' ComRelatorios keeps processos with any of the RTP, PEI or PIT flags set.
            query.And(Of DL54_Processo)(Function(x) x.RTP OrElse x.PEI OrElse x.PIT)
        ElseIf filtro = ProcessoTipoFiltroEnum.ComMedidasValidadas Then
            ' ComMedidasValidadas joins the processo medidas and keeps processos with RTP False
            ' that have at least one decided medida. Because a processo with several decided
            ' medidas matches several times, the query ends in SelectDistinct.
            query.Join(Of DL54_Processo, IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.Id, Function(z) z.IdProcesso) _
                .And(Of DL54_Processo)(Function(x) x.RTP = False) _
                .And(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.Decidida)
        End If

        ' SelectDistinct is applied to every filter, so each processo appears once.
        Return db.SqlList(Of DL54_ProcessoSimples)(query.SelectDistinct.ToSql)
    End Function

#Region "SaveProcessoCompleto"

    ''' <summary>
    ''' Este método assume que foi validado que pode validar este processo! Pode chamar o metodo: DL54_Processo_Service.CanSaveProcessoCompleto(processo)
    ''' </summary>
    ''' <param name="processo"></param>
    ''' <param name="user"></param>
    ''' <param name="ip"></param>
    ''' <remarks></remarks>
    Public Shared Sub SaveProcessoCompleto(processo As DL54_ProcessoCompleto, user As String, ip As String, idUser As Integer)

        ' Callers are expected to have validated the processo already. The DTO is merged into a
        ' copy of the stored data, which is then saved.
        Dim m = processo.Sinalizacao
        ' processoRaw holds the state before this save. Later it is given, unchanged, to the log
        ' and to the medidas notification so they can compare old and new.
        Dim processoRaw = DL54_DadosProcessoHelperService.GetDadosProcesso(processo.Id, False, True)
        ' When no stored processo exists, a new one is created from the sinalização's ids and the
        ' DTO's Ativo flag.
        If processoRaw.Processo Is Nothing Then processoRaw.Processo = New DL54_Processo(processo.Id, m.Id, m.IdAluno, m.AnoLetivo, processo.Ativo)

        Dim newProcesso As New DL54_DadosProcessoHelperService.DadosProcessoRaw
        ' Works on a deep clone so the edits below do not alter processoRaw, which must keep the
        ' previous values for the comparison after saving.
        newProcesso.Processo = processoRaw.Processo.DeepClone
        newProcesso.Processo.Fundamentacao = processo.Fundamentacao
        newProcesso.Processo.Homologacao = processo.Homologacao
        newProcesso.Processo.IneficienciaMedidas = processo.IneficienciaMedidas
        newProcesso.Processo.EstrategiasDificuldades = processo.EstrategiasDificuldades
        newProcesso.Processo.RTPAprovadoPorEE = processo.RTPAprovadoPorEE
        newProcesso.Processo.RTPAprovadoPorEEData = processo.RTPAprovadoPorEEData


        ' The report flags come from the DTO first. The medidas check below can only turn them
        ' off, never on.
        newProcesso.Processo.RTP = processo.TemRTP
        newProcesso.Processo.PEI = processo.TemPEI
        newProcesso.Processo.PIT = processo.TemPIT

        'Calcular estado das medidas....
        If newProcesso.Processo.RTP OrElse newProcesso.Processo.PEI OrElse newProcesso.Processo.PIT Then
            ' Runs only when some report is requested. Each of RTP, PEI and PIT is switched off
            ' when the aggregated medidas state reports False for it.
            Dim estadoAgregadoProcessoMedidas = VerificaEstadoProcessoMedidas(m.AnoLetivo, processo.Medidas)
            If estadoAgregadoProcessoMedidas.RTP = False Then newProcesso.Processo.RTP = False
            If estadoAgregadoProcessoMedidas.PEI = False Then newProcesso.Processo.PEI = False
            If estadoAgregadoProcessoMedidas.PIT = False Then newProcesso.Processo.PIT = False
        End If

        ' Only medidas that are proposed or decided are kept. A medida with both flags False is
        ' not part of the saved list.
        Dim newProcessoMedidas = (From m1 In processo.Medidas Where m1.Proposta = True OrElse m1.Decidida = True Select New IdentOrmModel.DL54_ProcessoMedidas With {.Id = m1.Id, _
                                                                                                                                                     .IdProcesso = m1.IdProcesso, _
                                                                                                                                                     .IdMedida = m1.IdMedida, _
                                                                                                                                                     .Decidida = m1.Decidida, _
                                                                                                                                                     .Proposta = m1.Proposta, _
                                                                                                                                                     .Fundamentacao = m1.Fundamentacao}).ToList()

        ' RTP_ReduzTurma is reset before being recalculated, so it is False whenever RTP is off or
        ' no RTP questionário was sent.
        newProcesso.Processo.RTP_ReduzTurma = False
        If newProcesso.Processo.RTP AndAlso processo.RTP IsNot Nothing Then
            ' Set when the class-reduction question holds the answer "Sim"; this match is not
            ' case-insensitive, unlike the PEI check below.
            newProcesso.Processo.RTP_ReduzTurma = processo.RTP.ExisteResposta(DefaultQuestionarioRTP.SeccaoReducaoTurma.IDperguntaSimNao, "Sim")

            For Each processoMedida In newProcessoMedidas
                ' For each kept medida, a question id is derived from processoMedida.Id. When the
                ' RTP answers contain that question, the text of its first answer becomes the
                ' medida's Fundamentacao.
                Dim medidaIdPergunta = DefaultQuestionarioRTP.GetIDPerguntaMedida(processoMedida.Id)
                If Not processo.RTP.Respostas.ContainsKey(medidaIdPergunta) Then
                    Continue For
                End If

                Dim l = processo.RTP.Respostas(medidaIdPergunta)
                If l.Any Then
                    processoMedida.Fundamentacao = l.First.ValorText
                End If
                ' The matched answer, and below the insufficiency question, are removed from the
                ' RTP answers before that questionário is saved, so this text is kept in the
                ' medida rows rather than in the questionário.
                processo.RTP.Respostas.Remove(medidaIdPergunta)
            Next

            processo.RTP.Respostas.Remove(DefaultQuestionarioRTP.SeccaoInsuficienciaMedidas.IDPergunta)
        End If

        ' NSE is reset and is True only when PEI stays on and its health-plan question has "Sim",
        ' compared ignoring case.
        newProcesso.Processo.NSE = False
        If newProcesso.Processo.PEI AndAlso processo.PEI IsNot Nothing Then
            newProcesso.Processo.NSE = processo.PEI.ExisteRespostaIgnoreCase(DefaultQuestionarioPEI.SeccaoPlanoSaudeInvidual.IDperguntaSimNao, "Sim")
        End If


        newProcesso.Medidas = newProcessoMedidas
        ' The RTP responsáveis replace the empty list and the PIT ones are appended. With only PIT
        ' on, the list holds just the PIT entries. All of them get Id 0 and the processo Id.
        newProcesso.Responsaveis = New List(Of DL54_Responsavel)
        If newProcesso.Processo.RTP Then newProcesso.Responsaveis =
            ConvertResponsaveisFromDTOWithIdZero(processo.ResponsaveisImplementacaoMedidas, processo.Id, DL54_ResponsavelType.ResponsaveisImplementacaoMedidasRTP).ToList
        If newProcesso.Processo.PIT AndAlso processo.ResponsaveisPIT.Count > 0 Then
            newProcesso.Responsaveis.AddRange(ConvertResponsaveisFromDTOWithIdZero(processo.ResponsaveisPIT, processo.Id, DL54_ResponsavelType.ResponsaveisImplementacaoMedidasPIT))
        End If

        ' Estágios are always rebuilt from the DTO with Id 0, whatever the report flags are.
        newProcesso.Estagios = ConvertEstagiosFromDTOWithIdZero(processo.Estagios, processo.Id)

        'NOTE: Na gravação do processo, nos dados de processo completo não são gravados/apagados os relatórios........
        Dim resultOK = DL54_DadosProcessoHelperService.TrySaveDadosProcesso(newProcesso, False, user, ip)
        ' Questionários, the log and the notification are handled only when the main save
        ' succeeded.
        If resultOK Then

            ' Each questionário is deleted when its report flag ended up False, otherwise saved. A
            ' questionário the DTO did not send is left untouched.
            SaveOrDeleteQuestionario(processo.RTP, Not newProcesso.Processo.RTP, DL54_TipoQuestionario.Rtp)
            SaveOrDeleteQuestionario(processo.PEI, Not newProcesso.Processo.PEI, DL54_TipoQuestionario.PEI)
            SaveOrDeleteQuestionario(processo.PIT, Not newProcesso.Processo.PIT, DL54_TipoQuestionario.PIT)

            ' The questionários are added to newProcesso only for the log comparison; they were
            ' already saved or deleted above.
            newProcesso.Questionarios = New List(Of DL54_QuestionarioRespostas)
            If processo.RTP IsNot Nothing Then newProcesso.Questionarios.Add(processo.RTP)
            If processo.PEI IsNot Nothing Then newProcesso.Questionarios.Add(processo.PEI)
            If processo.PIT IsNot Nothing Then newProcesso.Questionarios.Add(processo.PIT)
            DL54_ProcessoLogService.ProcessoGravadoV2(processoRaw, newProcesso, user, ip)

            'Serviço de notificação das medidas selectivas
            DL54_NotificationService.CheckAndNotifyMedidasSelectivasAdicionais(m.Id, processoRaw.Medidas, newProcesso.Medidas, idUser)
        End If
    End Sub

    ''' <summary>
    ''' A null questionário is ignored. Otherwise toDelete selects between removing it by Id and
    ''' saving it.
    ''' </summary>
    Private Shared Sub SaveOrDeleteQuestionario(respostas As DL54_QuestionarioRespostas, toDelete As Boolean, tipo As DL54_TipoQuestionario)
        If respostas Is Nothing Then Exit Sub

        If toDelete Then
            QuestionarioRespostas_Service.Eliminar(respostas.Id)
        Else
            QuestionarioRespostas_Service.Save(respostas)
        End If
    End Sub

#End Region
#Region "GetProcessoCompleto"
    ''' <summary>
    ''' The sinalização DTO is built from the data loaded with the processo, so the loaded
    ''' Sinalizacao is needed here.
    ''' </summary>
    Public Shared Function GetProcessoCompletoById(idProcesso As Integer) As DL54_ProcessoCompleto
        Dim processo = DL54_DadosProcessoHelperService.GetDadosProcesso(idProcesso, True, True)
        Dim s = New DL54_Sinalizacao(processo.Sinalizacao.Id, processo.Sinalizacao.AnoLetivo, processo.Sinalizacao.IdAluno, processo.Sinalizacao.Data, processo.Sinalizacao.IdProfessor, processo.Sinalizacao.IdUtilizador)

        Return BuildProcessoCompleto(processo, s)
    End Function

    ''' <summary>
    ''' Overload for callers that already hold the sinalização DTO; it is passed through as given.
    ''' </summary>
    Public Shared Function GetProcessoCompletoById(idProcesso As Integer, sinalizacao As DL54_Sinalizacao) As DL54_ProcessoCompleto
        Dim processo = DL54_DadosProcessoHelperService.GetDadosProcesso(idProcesso, False, True)
        Return BuildProcessoCompleto(processo, sinalizacao)
    End Function

    Public Shared Function GetProcessoCompletoAtivo(sinalizacao As DL54_Sinalizacao) As DL54_ProcessoCompleto
        Dim processo As DL54_Processo = IdentDataConnection.FirstOrDefault(Of DL54_Processo)(Function(x) x.IdSinalizacao = sinalizacao.Id AndAlso x.Ativo)
        ' Returns Nothing when the sinalização has no active processo.
        If processo Is Nothing Then Return Nothing

        Dim rawProcesso = DL54_DadosProcessoHelperService.GetDadosProcesso(processo.Id, False, False)
        ' The processo row read here replaces the one in the helper's result before the DTO is
        ' built.
        rawProcesso.Processo = processo

        Return BuildProcessoCompleto(rawProcesso, sinalizacao)
    End Function

    ''' <summary>
    ''' Keeps only the responsáveis of the given type and maps each to a DTOElemento with an empty
    ''' last field.
    ''' </summary>
    Private Shared Function ConvertResponsaveisToDTO(source As IEnumerable(Of DL54_Responsavel), tipo As Integer) As List(Of InovarServices.DALDTOs.DTOElemento)
        Return source _
            .Where(Function(r) r.IdTipo = tipo) _
            .Select(Function(r) New DTOElemento(r.Id, r.Nome, r.Funcao, r.IdUtilizador, "")).ToList()
    End Function

    ''' <summary>
    ''' Every converted responsável gets Id 0 and the given processo id and type, whatever Id the
    ''' DTO carried.
    ''' </summary>
    Private Shared Function ConvertResponsaveisFromDTOWithIdZero(source As IEnumerable(Of DTOElemento), idProcesso As Integer, tipo As Integer) As List(Of DL54_Responsavel)
        Return source.Select(Function(r) New DL54_Responsavel(0, tipo, idProcesso, r.NomeElemento, r.NomeDisciplina, r.FK_Utilizador)).ToList()
    End Function

    ''' <summary>
    ''' Copies each stored estágio field by field into the DTO, keeping its Id.
    ''' </summary>
    Private Shared Function ConvertEstagiosToDTO(source As IEnumerable(Of IdentOrmModel.DL54_Estagio)) As List(Of DL54_Estagio)
        Return source.Select(Function(r) New DL54_Estagio With {
                                         .Atividades = r.Atividades,
                                         .Calendarizacao = r.Calendarizacao,
                                         .Competencias = r.Competencias,
                                         .Id = r.Id,
                                         .Local = r.Local,
                                         .Responsavel = r.Responsavel
                                         }).ToList()
    End Function
    ''' <summary>
    ''' The reverse mapping sets Id 0 and the given processo id on every estágio.
    ''' </summary>
    Private Shared Function ConvertEstagiosFromDTOWithIdZero(source As IEnumerable(Of DL54_Estagio), idProcesso As Integer) As List(Of IdentOrmModel.DL54_Estagio)
        Return source.Select(Function(r) New IdentOrmModel.DL54_Estagio(0, idProcesso, r.Local, r.Atividades, r.Competencias, r.Calendarizacao, r.Responsavel)).ToList()
    End Function

    ''' <summary>
    ''' Builds the processo medidas by joining the student's rows with the medida catalogue, then
    ''' delegates to the list overload.
    ''' </summary>
    Friend Shared Function VerificaEstadoProcessoMedidas(anoLetivo As Integer, _
                                                         medidasAluno As List(Of IdentOrmModel.DL54_ProcessoMedidas), _
                                                         medidas As ILookup(Of Integer, DL54_Medida)) As DL54_ProcessoCompletoEstadoMedidas

        ' When either input is missing or empty, the result is a default
        ' DL54_ProcessoCompletoEstadoMedidas, without calling the validator.
        If medidas Is Nothing OrElse Not medidas.Any OrElse medidasAluno Is Nothing OrElse Not medidasAluno.Any Then
            Return New DL54_ProcessoCompletoEstadoMedidas
        End If

        Dim medidasDoProcesso = BuildMedidasProcesso(medidasAluno, medidas)
        Return VerificaEstadoProcessoMedidas(anoLetivo, medidasDoProcesso)

    End Function

    ''' <summary>
    ''' The evaluation itself is done by DL54_ValidadorProcessoMedidas.
    ''' </summary>
    Friend Shared Function VerificaEstadoProcessoMedidas(anoLetivo As Integer, medidas As List(Of DL54_ProcessoMedidas)) As DL54_ProcessoCompletoEstadoMedidas
        Return DL54_ValidadorProcessoMedidas.VerificaEstadoProcessoMedidas(anoLetivo, medidas)
    End Function

    Private Shared Function BuildMedidasProcesso(medidasDoAluno As List(Of IdentOrmModel.DL54_ProcessoMedidas), medidas As List(Of DL54_Medida)) As List(Of DL54_ProcessoMedidas)
        ' An empty or missing catalogue gives an empty list; otherwise the catalogue is indexed by
        ' Id for the lookup overload.
        If Not medidas.HasItems Then Return New List(Of DL54_ProcessoMedidas)
        Dim medidasById = medidas.ToLookup(Function(x) x.Id)
        Return BuildMedidasProcesso(medidasDoAluno, medidasById)
    End Function

    Private Shared Function BuildMedidasProcesso(medidasDoAluno As List(Of IdentOrmModel.DL54_ProcessoMedidas), medidasById As ILookup(Of Integer, DL54_Medida)) As List(Of DL54_ProcessoMedidas)
        Dim medidasProcesso As New List(Of DL54_ProcessoMedidas)

        ' Returns an empty list when either the student's rows or the catalogue lookup has no
        ' items.
        If Not medidasDoAluno.HasItems OrElse Not medidasById.HasItems Then Return medidasProcesso

        For Each m In medidasDoAluno
            ' Takes the first catalogue entry with the row's IdMedida. A row whose medida is not
            ' in the catalogue is skipped and does not appear in the result.
            Dim medida = medidasById(m.IdMedida).FirstOrDefault

            ' The resulting DTO combines the row's flags and Fundamentacao with the catalogue's
            ' category, order and description.
            If medida Is Nothing Then
                Continue For
            End If

            medidasProcesso.Add(New DL54_ProcessoMedidas(m.Id, m.IdProcesso, m.Proposta, m.Decidida, _
                                                            m.IdMedida, medida.IdCategoria, _
                                                            m.Fundamentacao, medida.Ordem, medida.Descricao))
        Next

        Return medidasProcesso
    End Function

#End Region
#Region "Reports"

    ''' <summary>
    ''' Associa report ao processo, saberemos o estado do report.... teremos que ter um metodo para obter toda a info necessária....
    ''' </summary>
    ''' <param name="idProcesso"></param>
    ''' <remarks></remarks>
    Public Shared Sub AssociarReport(idProcesso As Integer, tipo As DL54_TipoQuestionario, user As String, ip As String)
        ' A tipo outside the DL54_TipoQuestionario values is ignored, with no save and no log.
        If Not [Enum].IsDefined(GetType(DL54_TipoQuestionario), tipo) Then Exit Sub

        ' A missing processo exits inside the Using block, so nothing is saved or logged.
        Dim userIdent = BuildUserAndIp(user, ip)
        Dim processo As DL54_Processo
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            processo = db.FirstOrDefault(Of DL54_Processo)(Function(x) x.Id = idProcesso)
            If processo Is Nothing Then Exit Sub

            ' Only one flag is set to True for the given tipo. Flags already set for other reports
            ' are kept, and none is cleared here.
            If tipo = DL54_TipoQuestionario.Rtp Then
                processo.RTP = True
            ElseIf tipo = DL54_TipoQuestionario.PEI Then
                processo.PEI = True
            ElseIf tipo = DL54_TipoQuestionario.PIT Then
                processo.PIT = True
            End If

            db.Save(processo, userIdent)
        End Using
        ' Logged after the connection is closed, using the processo read earlier.
        DL54_ProcessoLogService.ReportAssociado(tipo, processo.AnoLetivo, processo.IdAluno, processo.IdSinalizacao, processo.Id, user, ip)

    End Sub
#End Region

    ''' <summary>
    ''' Builds the DTO through the same path as the lists, using the record's own AnoLetivo to find
    ''' the turma. FirstOrDefault gives Nothing when the student has no identification data.
    ''' </summary>
    Public Shared Function GetSinalizacao(idSinalizacao As Integer) As DL54_Sinalizacao
        Dim dbSinalizacao = IdentDataConnection.GetByID(Of IdentOrmModel.DL54_Sinalizacao)(idSinalizacao)

        Return BuildSinalizacoes(dbSinalizacao.AnoLetivo, New List(Of IdentOrmModel.DL54_Sinalizacao)({dbSinalizacao})).FirstOrDefault
    End Function

    ''' <summary>
    ''' anoLetivo selects which turma is shown for each sinalização. An id list that matches no row
    ''' returns an empty list.
    ''' </summary>
    Public Shared Function GetSinalizacoes(anoLetivo As Integer, ids As List(Of Integer)) As List(Of DL54_Sinalizacao)
        Dim dbSinalizacoes = IdentDataConnection.GetByIDs(Of IdentOrmModel.DL54_Sinalizacao)(ids)
        If Not dbSinalizacoes.Any Then Return New List(Of DL54_Sinalizacao)

        Return BuildSinalizacoes(anoLetivo, dbSinalizacoes)
    End Function

    ''' <summary>
    ''' With a professor id, only sinalizações of the students returned by GetIdsAlunosProfessorOuDT
    ''' are read; without one, every sinalização of the year is read.
    ''' </summary>
    Public Shared Function GetAlunosPropostos_V2(anoLetivo As Integer, idProfessor As Integer?) As List(Of DL54_Sinalizacao)
        Dim dbSinalizacoes As List(Of IdentOrmModel.DL54_Sinalizacao)

        If idProfessor.HasValue Then
            Dim idsAlunos = DL54_Service_PorAplicacao.GetIdsAlunosProfessorOuDT(idProfessor.Value, anoLetivo)
            dbSinalizacoes = GetSinalizacoesFromDB(anoLetivo, idProfessor.Value, idsAlunos)
        Else
            dbSinalizacoes = GetSinalizacoesFromDB(anoLetivo)
        End If

        Return BuildSinalizacoes(anoLetivo, dbSinalizacoes)
    End Function

#Region "Build and Get from DB"

    ''' <summary>
    ''' Each ORM row is turned into a DTO carrying the student's name, turma data, matrícula id and
    ''' Processo. Student data and turmas are fetched once for all the distinct student ids instead
    ''' of row by row.
    ''' </summary>
    Private Shared Function BuildSinalizacoes(anoLetivo As Integer, dbModels As List(Of IdentOrmModel.DL54_Sinalizacao)) As List(Of DL54_Sinalizacao)
        Dim result As New List(Of DL54_Sinalizacao)
        If dbModels Is Nothing OrElse Not dbModels.Any Then Return result

        '--- Aluno Dados
        Dim idsAlunos = dbModels.Distinct(Function(x) x.IdAluno).ToList
        ' The identifications are indexed by IdAluno so each row can find its student in the loop.
        Dim identificacaoAlunos = (New AlunoService).GetIdentificacoesSimples(idsAlunos).ToLookup(Function(x) x.IdAluno)

        '--- Turma Aluno Dados
        Dim turmasAlunoById = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, anoLetivo, False)

        For Each dbModel In dbModels
            Dim turmaAluno As DL54_TurmaAluno
            ' A student with no turma in that year gets an empty DL54_TurmaAluno built from the
            ' student id, so the row is still returned.
            If turmasAlunoById.ContainsKey(dbModel.IdAluno) Then turmaAluno = turmasAlunoById(dbModel.IdAluno) Else turmaAluno = New DL54_TurmaAluno(dbModel.IdAluno)

            ' A row whose student has no identification data is skipped, so the result can be
            ' shorter than dbModels.
            If Not identificacaoAlunos.Contains(dbModel.IdAluno) Then Continue For
            Dim DTOAlunoIdent = identificacaoAlunos(dbModel.IdAluno).First 'validando se o tal identificacaoAlunos.Contains(dbModel.IdAluno) mesmo assim pode não existir o aluno.

            Dim sinalizacao As New DL54_Sinalizacao(dbModel.Id, dbModel.AnoLetivo, dbModel.IdAluno, _
                                                    dbModel.Data, dbModel.IdProfessor, dbModel.IdUtilizador, _
                                                    DTOAlunoIdent.Nome, turmaAluno.DadosTurma, turmaAluno.IdMatricula, _
                                                    DTOAlunoIdent.Processo)
            result.Add(sinalizacao)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads every sinalização of the year, with no filter on professor or student.
    ''' </summary>
    Private Shared Function GetSinalizacoesFromDB(anoLetivo As Integer) As List(Of IdentOrmModel.DL54_Sinalizacao)
        Return IdentDataConnection.Select(Of IdentOrmModel.DL54_Sinalizacao)(Function(x) x.AnoLetivo = anoLetivo)
    End Function

#End Region
    Public Shared Function CheckAlunoTemMedidasDecididas(anoLetivo As Integer, idAluno As Integer) As Boolean
        ' Asks for decided medidas of the active processo, with no Proposta filter and no category
        ' names. Any returned row means True.
        Return GetMedidasAlunos(anoLetivo, (New List(Of Integer) From {idAluno}), True, Nothing, False).Any
    End Function

    ''' <summary>
    ''' Returns the decided medidas of the active processos of the year for the given students, with
    ''' category names filled in.
    ''' </summary>
    Public Shared Function GetMedidasAlunosDecididas(anoLetivo As Integer, ByVal idsAlunos As List(Of Integer)) As List(Of DL54_MedidaAlunoSimples)
        Dim decididas As Boolean? = True
        ' propostas is left as Nothing, so the query adds no Proposta condition.
        Dim propostas As Boolean?
        Return GetMedidasAlunos(anoLetivo, idsAlunos, decididas, propostas)
    End Function

#Region "GetMedidasAlunos - Precario!!!!"

    ''' <summary>
    ''' Joins processo medidas to the medida catalogue and to the processo, then appends the
    ''' caller's WHERE clause text as given.
    ''' </summary>
    Private Shared Function BuildMedidasAlunosQuery(mainWhereClause As String, decididas? As Boolean, propostas? As Boolean) As String

        Dim query = "select p.IdAluno,pm.IdProcesso, pm.IdMedida,m.Descricao,m.IdCategoria,m.Ordem,pm.Decidida,pm.Proposta " & _
                    " from dl54_ProcessoMedidas pm join dl54_medida m on pm.IdMedida= m.Id join DL54_Processo p on pm.IdProcesso = p.Id " & _
                    mainWhereClause

        ' Each flag adds a condition only when it has a value, written as 1 or 0. For example,
        ' decididas True with propostas Nothing appends " AND pm.Decidida= 1" and nothing for
        ' Proposta.
        If decididas.HasValue Then query &= " AND pm.Decidida= " & If(decididas.Value, 1, 0)
        If propostas.HasValue Then query &= " AND pm.Proposta= " & If(propostas.Value, 1, 0)

        Return query
    End Function

    Private Shared Function GetMedidasAlunos(anoLetivo As Integer, idsAlunos As List(Of Integer), decididas? As Boolean, propostas? As Boolean, Optional buildCategorias As Boolean = True) As List(Of DL54_MedidaAlunoSimples)
        ' An empty id list returns at once, so the IN list below always has at least one id.
        If idsAlunos.Count = 0 Then Return New List(Of DL54_MedidaAlunoSimples)


        ' Only Ativo processos of the given school year count, and the student ids are written
        ' into the SQL as a comma-separated list.
        Dim whereClause = String.Format("Where p.Ativo= 1 AND p.AnoLetivo={0} AND IdAluno in ({1})", anoLetivo, idsAlunos.ToCsv)
        Dim query = BuildMedidasAlunosQuery(whereClause, decididas, propostas)

        Return GetMedidasAlunosFromDB(query, buildCategorias)
    End Function

    Private Shared Function GetMedidasAlunosPorIdProcesso(idsProcessos As List(Of Integer), decididas? As Boolean, propostas? As Boolean) As List(Of DL54_MedidaAlunoSimples)
        If idsProcessos.Count = 0 Then Return New List(Of DL54_MedidaAlunoSimples)

        ' Filters by processo id only, without the Ativo or school-year conditions used by
        ' GetMedidasAlunos.
        Dim whereClause = String.Format("Where pm.IdProcesso in ({0})", idsProcessos.ToCsv)
        Dim query = BuildMedidasAlunosQuery(whereClause, decididas, propostas)

        Return GetMedidasAlunosFromDB(query)
    End Function

    ''' <summary>
    ''' An empty query string returns an empty list without opening a connection.
    ''' </summary>
    Private Shared Function GetMedidasAlunosFromDB(query As String, Optional buildCategorias As Boolean = True) As List(Of DL54_MedidaAlunoSimples)
        If String.IsNullOrEmpty(query) Then Return New List(Of DL54_MedidaAlunoSimples)

        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            Dim result = db.SqlList(Of DL54_MedidaAlunoSimples)(query)
            ' When buildCategorias is False, the rows are returned without category names.
            If Not buildCategorias Then Return result

            ' Rows are grouped by category so each category is looked up once and its singular and
            ' plural names copied to every medida in the group.
            For Each medidasCategoria In result.GroupBy(Function(x) x.IdCategoria)
                Dim categoria = DL54_Medida_Categoria.FromID(medidasCategoria.First.IdCategoria)
                For Each m In medidasCategoria
                    m.Categoria = categoria.Descricao
                    m.CategoriaPlural = categoria.DescricaoPlural
                Next
            Next

            Return result
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Single-processo form of the list method; FirstOrDefault gives Nothing when it returns no
    ''' entry.
    ''' </summary>
    Public Shared Function GetDadosReportIdentificacaoNecessidades(idProcesso As Integer, comDisciplinasPorMedida As Boolean, apenasDecididas As Boolean) As DL54_IdentificacaoNecessidades
        Return GetDadosReportIdentificacaoNecessidades(New List(Of Integer) From {idProcesso}, comDisciplinasPorMedida, apenasDecididas).FirstOrDefault
    End Function


    ''' <summary>
    ''' Lista que tb contêm as turmas associadas .... tb se  a turma é da aplicação de multiplicidade que o processo está associado mesmo não estando...
    ''' </summary>
    ''' <param name="anoLetivoFrom"></param>
    ''' <param name="anoLetivoTo">Selecciona-se processos do AnoLetivoFrom, e assume-se que se quer a turma do AnoLetivoTo</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetProcessosComTurma(anoLetivoFrom As Integer, anoLetivoTo As Integer, Optional filtro As ProcessoTipoFiltroEnum = ProcessoTipoFiltroEnum.Nenhum) As List(Of DL54_ProcessoAlunoTurma)
        ' Processos are taken from anoLetivoFrom, while the turma is looked up in anoLetivoTo.
        Dim result As New List(Of DL54_ProcessoAlunoTurma)
        Dim processos As New List(Of DL54_ProcessoSimples)

        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            processos = GetProcessosSimples(db, anoLetivoFrom, Nothing, filtro)
        End Using
        ' When no processo matches, it returns before any student or turma lookup.
        If Not processos.Any Then Return result

        '--- Aluno ID
        Dim idsAlunos = processos.Distinct(Function(x) x.IdAluno).ToList

        '--- Aluno Hash Nome and Processo
        Dim nomeAlunos = InovarServices.EnsinoBasico.UtilService.HashNomesAlunos(idsAlunos)
        ' Only the combined process-and-name lookup is read in the loop below.
        Dim hashidentificacaoAluno = InovarServices.EnsinoBasico.UtilService.HashProcessosENomesAlunos(idsAlunos)

        '--- Turma Aluno Dados
        Dim turmasAlunoById = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, anoLetivoTo, False)

        For Each processo As DL54_ProcessoSimples In processos
            Dim turmaAluno As DL54_TurmaAluno
            ' A student with no turma in anoLetivoTo is skipped, so this list includes only
            ' processos whose student has a turma that year.
            If turmasAlunoById.ContainsKey(processo.IdAluno) Then turmaAluno = turmasAlunoById(processo.IdAluno) Else Continue For

            ' A student missing from the identification lookup is also skipped.
            If Not hashidentificacaoAluno.ContainsKey(processo.IdAluno) Then Continue For
            Dim DTOAlunoIdent = hashidentificacaoAluno(processo.IdAluno)

            ' Item2 and Item1 of the identification tuple are passed in that order, together with
            ' the processo and the turma data.
            Dim processoAlunoTurma = New DL54_ProcessoAlunoTurma(processo, turmaAluno.DadosTurma, DTOAlunoIdent.Item2, DTOAlunoIdent.Item1)
            result.Add(processoAlunoTurma)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Overwrites the three text fields of the processo and saves the whole row with the new audit
    ''' string. An unknown id does nothing.
    ''' </summary>
    Public Shared Sub UpdateFundamentacoesProcesso(idProcesso As Integer, fundamentacao As String, estrategias As String, insuficienciaMedidas As String, user As String, ip As String)
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            Dim processo = db.FirstOrDefault(Of DL54_Processo)(Function(x) x.Id = idProcesso)
            If processo Is Nothing Then Exit Sub
            processo.Fundamentacao = fundamentacao
            processo.EstrategiasDificuldades = estrategias
            processo.IneficienciaMedidas = insuficienciaMedidas
            db.Save(processo, BuildUserAndIp(user, ip))
        End Using
    End Sub

    ''' <summary>
    ''' Tem pelo menos uma medida validada da categoria "MEDIDAS ADICIONAIS"
    ''' </summary>
    ''' <param name="idProcesso"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TemMedidasAdicionaisDecididas(idProcesso As Integer) As Boolean
        ' Uses bound parameters for the processo and the Adicionais category id. The query returns
        ' 1 only when a decided medida of that category exists.
        Dim query = "select 1 where exists(" _
            & "select pm.id from dl54_processomedidas pm join DL54_Medida m on pm.IdMedida= m.Id" _
            & " where pm.IdProcesso=@idProcesso and pm.Decidida= 1 and m.IdCategoria= @idCateg" _
            & " )"
        ' Any result other than 1 counts as False.
        Return IdentDataConnection.SqlScalar(Of Integer)(query, New With {.idProcesso = idProcesso, .idCateg = DL54_Medida_Categoria.Adicionais.Id}) = 1
    End Function
#Region "Estado do Processo - Medidas"
    ''' <summary>
    ''' Detecta estados até validação - VERSÃO MAIS LEVE, para listagens....
    ''' </summary>
    ''' <param name="idProcesso"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEstadoMedidasDecididas(idProcesso As Integer) As DL54_EstadoMedidas
        ' Reads the distinct categories of the processo's decided medidas, whether the processo is
        ' active or not, and lets DL54_EstadoMedidas derive the state from them.
        Dim query = "select distinct m.IdCategoria from dl54_processomedidas pm join DL54_Medida m on pm.IdMedida= m.Id" _
                & " where pm.IdProcesso=@idProcesso and pm.Decidida= 1;"

        Dim dbCategsIds = IdentDataConnection.SqlList(Of Integer)(query, New With {.idProcesso = idProcesso})

        Return DL54_EstadoMedidas.FromIdsCategorias(dbCategsIds)
    End Function

    ''' <summary>
    ''' Get do estado do processo, considerando as medidas do processo....
    ''' Foi encontrado inconsistencias entre: "VerificaEstadoProcessoMedidas" e "GetEstadoMedidasDecididas"
    ''' Neste metodo, propositadamente, os concceitos de "proposta" e "decidida", estão invertidos.... "propostas" aqui, quer dizer "decididas" nas restantes medidas ,e "decididas" aqui, na realidade são propostas de RTP a avaliar
    ''' </summary>
    ''' <param name="idProcesso"></param>
    ''' <param name="propostas"></param>
    ''' <param name="decididas"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEstadoProcessoMedidas(idProcesso As Integer, propostas As Boolean?, decididas As Boolean?) As DL54_EstadoMedidas
        ' A non-positive id returns a default state without querying.
        If idProcesso <= 0 Then Return New DL54_EstadoMedidas

        ' Selects the category of every medida linked to the processo, with at most one row per
        ' category because of SelectDistinct.
        Dim query = New JoinSqlBuilder(Of DL54_Medida, DL54_Medida)() _
                .Select(Of DL54_Medida)(Function(x) x.IdCategoria) _
                .Join(Of DL54_Medida, IdentOrmModel.DL54_ProcessoMedidas)( _
                    Function(x) x.Id, Function(z) z.IdMedida _
                ).Where(Of IdentOrmModel.DL54_ProcessoMedidas)( _
                    Function(x) x.IdProcesso = idProcesso _
                )

        ' Each filter is added when its argument has a value, whatever that value is, and then
        ' requires the flag to be True. Passing False adds the same condition as True.
        If propostas.HasValue Then query = query.And(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.Proposta = True)
        If decididas.HasValue Then query = query.And(Of IdentOrmModel.DL54_ProcessoMedidas)(Function(x) x.Decidida = True)

        Dim dbIdsCategorias = IdentDataConnection.SqlList(Of Integer)(query.SelectDistinct.ToSql())

        Return DL54_EstadoMedidas.FromIdsCategorias(dbIdsCategorias)
    End Function

#End Region
#Region "SubMedidas por Aplicação"

    'USADO NA MATRICULA DO ALUNO...
    Public Shared Function GetTemSubMedidasValidadas(db As IDbConnection, idAluno As Integer, anoLetivo As Integer, idTurma As Integer, app As Integer) As Boolean
        ' True when the list query below returns at least one sub-medida for that turma and app.
        Return GetSubMedidasValidadas(db, idAluno, anoLetivo, idTurma, app).Any
    End Function

    ' Uso do Menu....
    Public Shared Function GetSubMedidasValidadas(idAluno As Integer, anoLetivo As Integer, idTurma? As Integer, app? As Integer) As List(Of DL54_AcomodacaoAluno)
        ' Opens its own connection and hands it to the connection-taking overload.
        Dim result As List(Of DL54_AcomodacaoAluno)
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            result = GetSubMedidasValidadas(db, idAluno, anoLetivo, idTurma, app)
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the student's DL54_AcomodacaoAluno rows whose accommodation belongs to a medida that
    ''' is decided in the student's active processo for the same year.
    ''' </summary>
    Public Shared Function GetSubMedidasValidadas(db As IDbConnection, idAluno As Integer, anoLetivo As Integer, idTurma? As Integer, app? As Integer) As List(Of DL54_AcomodacaoAluno)

        ' The join links the accommodation to the processo medida by IdMedida. Student and year
        ' are checked on both the accommodation row and the processo, so rows from another
        ' processo or year do not match.
        Dim query = New JoinSqlBuilder(Of DL54_AcomodacaoAluno, DL54_AcomodacaoAluno)() _
                .SelectAll(Of DL54_AcomodacaoAluno)() _
                .Join(Of DL54_AcomodacaoAluno, DL54_Acomodacao)( _
                    Function(x) x.IdAcomodacao, Function(z) z.Id _
                ).Join(Of DL54_Acomodacao, IdentOrmModel.DL54_ProcessoMedidas)( _
                    Function(x) x.IdMedida, Function(z) z.IdMedida _
                ).Join(Of IdentOrmModel.DL54_ProcessoMedidas, DL54_Processo)( _
                    Function(x) x.IdProcesso, Function(z) z.Id _
                ).Where(Of DL54_AcomodacaoAluno)( _
                    Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo _
                ).And(Of DL54_Processo)( _
                    Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo AndAlso x.Ativo _
                ).And(Of IdentOrmModel.DL54_ProcessoMedidas)( _
                    Function(x) x.Decidida)

        ' The turma and app filter applies only when both are given; with one of them missing, all
        ' turmas and apps are included.
        If idTurma.HasValue AndAlso app.HasValue Then query = query.And(Of DL54_AcomodacaoAluno)(Function(x) x.IdTurma = idTurma.Value AndAlso x.AplicacaoOrigem = app.Value)

        ' SelectDistinct keeps one row per accommodation even when the joins match it several
        ' times.
        Return db.SqlList(Of DL54_AcomodacaoAluno)(query.SelectDistinct.ToSql)
    End Function

#End Region

    ''' <summary>
    ''' Builds the audit string used by the saves and updates in this class from the user and the
    ''' IP.
    ''' </summary>
    Friend Shared Function BuildUserAndIp(user As String, ip As String) As String
        Return InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip, 250)
    End Function

    Public Shared Function GetIdadeAluno(appItem As AppItem, dataNasc As Date, anoLetivo As Integer, idAnoAluno As Integer) As Integer
        Dim service = New UtilService

        ' For the RVP app, age comes from UtilService's annual-period calculation, which also uses
        ' the school year and the student's idAnoAluno.
        If appItem = AppItem.RVP Then
            Return service.CalculaIdade(dataNasc.Date, Periodo.Anual, anoLetivo, idAnoAluno)
        End If

        ' For every other app, age is computed at 1 September of anoLetivo, using only the date
        ' part of the birth date.
        Return service.CalculaIdade(dataNasc.Date, New Date(anoLetivo, 9, 1))
    End Function


    ''' <summary>
    ''' Tem ou não medidas associadas... 
    ''' </summary>
    ''' <param name="idAluno"></param>
    ''' <param name="anoLetivo"></param>
    ''' <param name="codsInternos"></param>
    ''' <param name="decididas"></param>
    ''' <param name="propostas"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TemMedidasByCodsInternos(idAluno As Integer, anoLetivo As Integer, codsInternos As List(Of Integer), decididas As Boolean?, propostas As Boolean?) As Boolean

        ' An empty or missing code list gives False without querying.
        If codsInternos Is Nothing OrElse Not codsInternos.Any Then Return False

        ' Matches the student's active processo of that year and medidas whose CodigoInterno is in
        ' the list; decididas and propostas add optional filters.
        Dim whereClause = String.Format("Where p.Ativo= 1 AND p.AnoLetivo={0} AND IdAluno = {1} AND CodigoInterno in ({2})", anoLetivo, idAluno, codsInternos.ToCsv)

        Dim innerQuery = BuildMedidasAlunosQuery(whereClause, decididas, propostas)

        ' Wraps the medidas query in an exists test, so the scalar is 1 only when some row
        ' matches, and anything else counts as False.
        Dim query = "select 1 where exists(" & innerQuery & ")"
        Return IdentDataConnection.SqlScalar(Of Integer)(query, Nothing) = 1

    End Function

    Public Shared Function EstadoParaDiplomasCertificados(idAluno As Integer, anoLetivo As Integer) As Boolean?
        ' Returns Nothing for a school year of 1900 or earlier, and also when the student has no
        ' sinalização that year.
        If anoLetivo <= 1900 Then Return Nothing

        If Not ExisteSinalizacao(idAluno, anoLetivo) Then Return Nothing

        ' Otherwise returns whether the active processo has a decided medida with the
        ' AdaptacoesSignificativas internal code, with no Proposta filter.
        Return TemMedidasByCodsInternos(idAluno, anoLetivo, New List(Of Integer) From {DL54_MedidasService.CodInternoAdaptacoesSignificativas}, True, Nothing)

    End Function
End Class
