' Builds DL54 notifications about flagged students and sends them as internal messages to the
' EMAEI coordinator and to each class's class director. Callers build DL54_Notificacao items from
' an import list, from a single sinalizacao, or from newly added measures, and every path ends in
' Notify. Notify looks up recipients and signaller names on a started task. It groups items by
' notification type and then by class, and sends one message per item. The measures path notifies
' only when selective or additional measures appear on a sinalizacao that had none among its
' existing measures.
Imports InovarDal.IdentModel
Imports InovarDal.IdentOrmModel
Imports InovarServices.GLOBAL_
Imports InovarServices.GLOBAL_.Mensagens
Imports InovarServices.EnsinoBasico
Imports InovarServices
Class DL54_NotificationService
#Region "Notifications"

    ''' <summary>
    ''' Chooses the title and body template in Notify. Any value other than Medidas is treated as
    ''' Sinalizacao.
    ''' </summary>
    Friend Enum TipoNotificacao
        Sinalizacao = 0
        Medidas = 1
    End Enum


    ''' <summary>
    ''' One message to send: the student's name, the class data used for grouping and for the
    ''' director lookup, and the user id whose name fills the first placeholder.
    ''' </summary>
    Public Class DL54_Notificacao

        Public Property NomeAluno As String

        Public Property DadosTurma As DL54_Turma

        Public Property IdUtilizadorSinalizacao As Integer

        Public Property Tipo As TipoNotificacao

        Public Sub New(nAluno As String, dadosTurma As DL54_Turma, idUserSinalizacao As Integer, tipo As TipoNotificacao)
            Me.NomeAluno = nAluno
            Me.DadosTurma = dadosTurma
            Me.IdUtilizadorSinalizacao = idUserSinalizacao
            Me.Tipo = tipo
        End Sub

    End Class

    ''' <summary>
    ''' Notificar sinalizacao DL54 para todos os diretores de turmas
    ''' </summary>
    Friend Shared Sub Notify(notificacoes As List(Of DL54_Notificacao))
        ' Nothing or an empty list sends nothing. The work runs on a started task, so Notify
        ' returns before any lookup or send happens, and callers get no result or exception back
        ' from it.
        If (notificacoes IsNot Nothing AndAlso notificacoes.Any()) Then

            Task.Factory.StartNew(
            Sub()
                Dim listIdsUsers As New List(Of Integer)()
                'sinalizacao coordenador adjunto EMAEI ja verifica se tem perfil na escola
                Dim IdCoordenadorDL54 As Integer = DL54_EquipaEMAEIService.GetIdUtilizadorCoordenadorEMAEI(Now.Date)
                ' The coordinator is looked up for today's date. A non-positive id means there is
                ' none, and the coordinator is then left out of every message.
                If (IdCoordenadorDL54 > 0) Then
                    listIdsUsers.Add(IdCoordenadorDL54)
                End If
                'Dictionary(Of IdUtilizador,NomeUtilizador)
                Dim usersNomes As Dictionary(Of Integer, String) = UtilizadorService.HashNomesUtilizadores(notificacoes.Select(Function(x) x.IdUtilizadorSinalizacao).ToList())
                Dim tituloMsg As String = ""
                Dim corpoMsg As String = ""

                For Each g As IGrouping(Of TipoNotificacao, DL54_Notificacao) In notificacoes.GroupBy(Function(x) x.Tipo)

                    If (g.Key = TipoNotificacao.Medidas) Then
                        tituloMsg = "DL54 - sinalização expandida para medidas seletivas/adicionais"
                        corpoMsg = "{0} assinalou medidas seletivas/adicionais ao aluno {1} da turma {2}."
                    Else 'Sinalizacao
                        tituloMsg = "DL54 - nova sinalização"
                        corpoMsg = "{0} sinalizou o aluno {1} da turma {2}."
                    End If

                    ' The key joins the class id and the numeric Aplicacao value. For example,
                    ' class 12 with Aplicacao 1 gives "12#1", so equal class ids under different
                    ' Aplicacao values form separate groups.
                    For Each g2 As IGrouping(Of String, DL54_Notificacao) In g.GroupBy(Function(x) x.DadosTurma.IdTurma.ToString() & "#" & CInt(x.DadosTurma.Aplicacao).ToString())

                        Dim primeira As DL54_Notificacao = g2.First()

                        'AO dicionario dos utilizadores da sinalizacao juntar o idUtilizador dos DT apenas da turma da primeira notificacao..
                        Dim destinatarios As New List(Of Integer)(listIdsUsers)

                        ' Copying the coordinator list for each class keeps one class's director
                        ' out of another class's recipients. The director is taken from the first
                        ' item because every item in the group shares that class.
                        Dim idDirectorTurma = TurmaService.GetIdDirectorTurma(primeira.DadosTurma.Aplicacao, primeira.DadosTurma.IdTurma)
                        Dim idUser = UtilizadoresService.GetIdUtilizador(idDirectorTurma)
                        If (idUser > 0) Then
                            destinatarios.Add(idUser)
                        End If

                        'NOTIFICAR DTT da turma
                        For Each sinalizacao In g2
                            Dim nomeUserSinalizacao As String = ""
                            ' A signaller with no name entry gives an empty name rather than an
                            ' error, so the message then starts with the verb.
                            If (usersNomes.ContainsKey(sinalizacao.IdUtilizadorSinalizacao)) Then
                                nomeUserSinalizacao = usersNomes(sinalizacao.IdUtilizadorSinalizacao)
                            End If
                            ' Placeholders: {0} is the signaller name, {1} the student, {2} the
                            ' class name with year. Each item in the class group sends its own
                            ' message to the same recipients.
                            Dim msgDt As String = String.Format(corpoMsg, nomeUserSinalizacao, sinalizacao.NomeAluno, sinalizacao.DadosTurma.NomeTurmaComAno)

                            Dim eMsg As New MensagensService()
                            eMsg.EnviaMensagemByInovar(destinatarios, tituloMsg, msgDt)
                        Next

                    Next

                Next

            End Sub)

        End If

    End Sub


    ''' <summary>
    ''' Notificar sinalizacao DL54(topico:sel/adi)
    ''' </summary>
    Friend Shared Sub NotifySinalizacoes(alunos As List(Of DL54_ProcessoParaImportar), idUtilizadorSinalizador As Integer)

        ' Every imported student is attributed to the same signalling user and sent as a
        ' Sinalizacao.
        Dim listNot As List(Of DL54_Notificacao) = alunos.Select(Function(a) New DL54_Notificacao(a.NomeAluno, a.DadosTurma, idUtilizadorSinalizador, TipoNotificacao.Sinalizacao)).ToList()

        Notify(listNot)

    End Sub

    ''' <summary>
    ''' Notificar sinalizacao DL54(topico:sel/adi)
    ''' </summary>
    Friend Shared Sub NotifySinalizacao(idSinalizacao As Integer)

        Dim sinalizacao = DL54_Service.GetSinalizacao(idSinalizacao)

        ' An unknown id sends nothing. Otherwise the signaller is the proposing user stored on the
        ' sinalizacao.
        If (sinalizacao Is Nothing) Then Return

        Dim n As New DL54_Notificacao(sinalizacao.AlunoNome, sinalizacao.DadosTurma, sinalizacao.IdUtilizadorProposta, TipoNotificacao.Sinalizacao)

        Notify({n}.ToList())

    End Sub

    ''' <summary>
    ''' Verificar se foram atribuidas medidas seletivas/adicionais, entao notificar DTT
    ''' </summary>
    Friend Shared Sub CheckAndNotifyMedidasSelectivasAdicionais(idSinalizacao As Integer,
                                      existentes As List(Of DL54_ProcessoMedidas),
                                      novas As List(Of DL54_ProcessoMedidas),
                                      idUtilizadorSinalizadorMedidas As Integer
                                      )
        If (novas Is Nothing OrElse Not novas.Any()) Then
            Return
        End If
        'Lista das novas sinalizadas que nao estavam inicialmente
        Dim idsNovas As List(Of Integer) = GetIdsExcept(novas, existentes)

        If (Not idsNovas.Any()) Then
            Return
        End If

        ' Existing measures that already include selective or additional ones end the check.
        ' Example: existing {4}, new {4, 9} gives idsNovas {9}. If 4 is universal and 9 is
        ' selective, a message is sent. If 4 were already selective, nothing is sent.
        If (existentes IsNot Nothing AndAlso existentes.Any()) Then

            Dim estadoExistentes As DL54_EstadoMedidas = DL54_MedidasService.GetTiposCategoriasByIdsMedidas(existentes.Select(Function(x) x.IdMedida).Distinct())

            If (estadoExistentes.TemSelectivasOuAdicionais) Then
                Return
            End If
        End If


        Dim estadoMedidas As DL54_EstadoMedidas = DL54_MedidasService.GetTiposCategoriasByIdsMedidas(idsNovas)


        If (Not estadoMedidas.TemSelectivasOuAdicionais) Then
            Return
        End If

        Dim sinalizacao = DL54_Service.GetSinalizacao(idSinalizacao)

        If (sinalizacao Is Nothing) Then Return

        Dim n As New DL54_Notificacao(sinalizacao.AlunoNome, sinalizacao.DadosTurma, idUtilizadorSinalizadorMedidas, TipoNotificacao.Medidas)

        Notify({n}.ToList())

    End Sub

    ''' <summary>
    ''' Returns the distinct measure ids in source that are absent from except. Example: source ids
    ''' 3, 5, 5, 7 with except {5} gives {3, 7}. An empty or missing except gives {3, 5, 7}.
    ''' </summary>
    Private Shared Function GetIdsExcept(source As List(Of DL54_ProcessoMedidas), [except] As List(Of DL54_ProcessoMedidas)) As List(Of Integer)
        If ([except] Is Nothing OrElse Not [except].Any()) Then
            Return source.Select(Function(x) x.IdMedida).Distinct().ToList()
        End If

        Return source.FindAll(Function(x) Not [except].Any(Function(z) x.IdMedida = z.IdMedida)).Select(Function(x) x.IdMedida).Distinct().ToList()
    End Function

#End Region

End Class
