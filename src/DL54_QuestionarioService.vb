#Region " Imports "

Option Explicit On
Option Strict On


Imports System.Linq
Imports System.Collections.Generic

Imports InovarDal.IdentOrmModel
Imports InovarDal.QuestionariosCommonObjects

Imports InovarMais.Core.Extensions.Collections

#End Region


''' <summary>
''' Builds the PIT, PEI and RTP questionnaires for a process, creating its answer sheet when missing
''' and adapting the sections to its placements and measures.
''' </summary>
Public Class DL54_QuestionarioService

#Region " [ Public Interface ] "


#Region " Get Questionario(s) "


    ''' <summary>
    ''' Retorna o questionário PIT ou null.
    ''' preencherComPerguntasEstagio: se true, vai obter os estágios do processo para preencher as respostas.
    ''' </summary>
    Public Shared Function GetQuestionarioPIT(processo As DL54_ProcessoCompleto, preencherComPerguntasEstagio As Boolean) As QQuestionario
        ' obter o default.
        Dim q As QQuestionario = LoadAtivo(processo.Sinalizacao.AnoLetivo, DL54_TipoQuestionario.PIT)
        ' With no questionnaire, the process is left unchanged and no answer sheet is created.
        If q Is Nothing Then
            Return q
        End If


        '' criar um QuestionarioRespostas caso ainda não exista.
        If processo.PIT Is Nothing Then
            ' An existing answer sheet is kept. Only a missing one is created, tied to this
            ' questionnaire's ID.
            processo.PIT = New DL54_QuestionarioRespostas(DL54_TipoQuestionario.PIT, processo.Id, processo.Sinalizacao.IdAluno, processo.Sinalizacao.AnoLetivo, q.ID)
        End If


        '' adicionar as perguntas e respostas do Estágio em contexto laboral, se existirem estagios para este processo.
        If preencherComPerguntasEstagio Then
            UpdateQuestionarioRespostasPITcomEstagios(q, processo)
        End If

        Return q
    End Function


    ''' <summary>
    ''' Retorna o questionário PEI ou null.
    ''' </summary>
    Public Shared Function GetQuestionarioPEI(processo As DL54_ProcessoCompleto) As QQuestionario
        ' obter o default.
        Dim q As QQuestionario = LoadAtivo(processo.Sinalizacao.AnoLetivo, DL54_TipoQuestionario.PEI)
        If q Is Nothing Then
            Return q
        End If


        '' criar um QuestionarioRespostas caso ainda não exista.
        If processo.PEI Is Nothing Then
            processo.PEI = New DL54_QuestionarioRespostas(DL54_TipoQuestionario.PEI, processo.Id, processo.Sinalizacao.IdAluno, processo.Sinalizacao.AnoLetivo, q.ID)
        End If

        '' obter as outras respostas relativas ao processo.

        If processo.TemPIT Then
            ' The yes/no answer is rewritten on every call, so it always follows TemPIT.
            processo.PEI.Respostas(DefaultQuestionarioPEI.SeccaoPIT.IDperguntaSimNao) = {New QResposta() With {.ID = "1", .ValorText = "Sim"}}.ToList()
        Else
            processo.PEI.Respostas(DefaultQuestionarioPEI.SeccaoPIT.IDperguntaSimNao) = {New QResposta() With {.ID = "0", .ValorText = "Não"}}.ToList()
        End If

        Return q
    End Function


    ''' <summary>
    ''' Retorna o questionário RTP ou null.
    ''' </summary>
    Public Shared Function GetQuestionarioRTP(processo As DL54_ProcessoCompleto) As QQuestionario
        ' obter o default.
        Dim q As QQuestionario = LoadAtivo(processo.Sinalizacao.AnoLetivo, DL54_TipoQuestionario.RTP)
        If q Is Nothing Then
            Return q
        End If


        '' criar um QuestionarioRespostas caso ainda não exista.
        If processo.RTP Is Nothing Then
            processo.RTP = New DL54_QuestionarioRespostas(DL54_TipoQuestionario.RTP, processo.Id, processo.Sinalizacao.IdAluno, processo.Sinalizacao.AnoLetivo, q.ID)
        End If


        '' remover as perguntas das medidas se não existirem medidas para o processo, 
        '' ou se não existirem respostas para o questionário.

        UpdateQuestionarioRespostasRTPComMedidas(q, processo)

        Return q
    End Function


#End Region


#End Region


#Region " [ Private methods ] "


    ''' <summary>
    ''' Does nothing without a PIT answer sheet, without placements, or without the placements
    ''' section. Each placement becomes its own section, numbered from that section's Ordem: with
    ''' Ordem 4 and three placements, the new sections get 4, 5 and 6.
    ''' </summary>
    Private Shared Sub UpdateQuestionarioRespostasPITcomEstagios(ByRef q As QQuestionario, ByRef processo As DL54_ProcessoCompleto)
        If q Is Nothing Then Exit Sub


        '' se não existirem os estagios a questão não é apresentada.
        If processo.PIT Is Nothing Then
            Exit Sub
        ElseIf processo.Estagios Is Nothing OrElse Not processo.Estagios.Any Then
            Exit Sub
        End If


        '' constantes.
        Dim titulo = "Experiência em contexto laboral/estágio - {0}"
        Dim seccao = q.GetSeccaoByID(DefaultQuestionarioPIT.SeccaoEstagios.ID)
        If seccao Is Nothing Then
            Exit Sub
        End If
        Dim ordem = seccao.Ordem


        '' para cada estagio, criar uma seccção.
        For Each e In processo.Estagios

            Dim s As New QSeccao() With {.Ordem = ordem}
            ' String.Format shows a Nothing Local as an empty string.
            s.Nome = String.Format(titulo, e.Local)


            '' Atividades
            AddPerguntaEResposta(2, "Atividades", e.Atividades, s, processo.PIT)

            '' Competências a adquirir
            AddPerguntaEResposta(3, "Competências a adquirir", e.Competencias, s, processo.PIT)

            '' Calendarizacao
            AddPerguntaEResposta(4, "Calendarização", e.Calendarizacao, s, processo.PIT)

            '' Responsável pelo acompanhamento
            AddPerguntaEResposta(5, "Responsável pelo acompanhamento", e.Responsavel, s, processo.PIT)


            '' adicionar a seccao ao questionário.
            q.Seccoes.Add(s)


            ' incrementar a ordem.
            ordem += 1
        Next e

    End Sub


    ''' <summary>
    ''' The question ID is a new GUID on every call. Answers written under IDs from earlier calls
    ''' are never replaced here.
    ''' </summary>
    Private Shared Sub AddPerguntaEResposta(ordem As Integer, textoPergunta As String, resposta As String, ByRef s As QSeccao, ByRef resp As DL54_QuestionarioRespostas)
        ' criar as perguntas.
        Dim idpergunta As String = Guid.NewGuid().ToString()
        s.AddPergunta(idpergunta, ordem, textoPergunta)

        ' adicionar as respostas.
        resp.Respostas(idpergunta) = { _
            New QResposta() With {.ID = Guid.NewGuid().ToString(), .ValorText = resposta} _
            }.ToList()
    End Sub


    ''' <summary>
    ''' Needs a non-null Medidas list. Only decided, non-universal measures are turned into
    ''' questions.
    ''' </summary>
    Private Shared Sub UpdateQuestionarioRespostasRTPComMedidas(ByRef q As QQuestionario, ByRef processo As DL54_ProcessoCompleto)
        If q Is Nothing Then Exit Sub


        '' se não existirem respostas, o questionário não é alterado.
        If processo.RTP Is Nothing Then
            Exit Sub
        End If
        ' se medidas não forem do tipo universal e estiverem decididas, são seleccionadas.
        Dim medidas = processo.Medidas.FindAll(Function(x) x.IdCategoria <> DL54_Medida_Categoria.Universais.Id AndAlso x.Decidida)


        '' obter os estados da medidas.
        Dim e = processo.EstadoMedidas
        Dim msel = e.MedidasSeletivas
        Dim madd = e.MedidasAdicionais


        '' se não existirem medidas adicionais nem seletivas, remover as secções respectivas.
        If Not msel AndAlso Not madd Then
            ' remover as seccções.
            q.Seccoes.RemoveAll(Function(x) x.ID.IsIn({
                                                       DefaultQuestionarioRTP.SeccaoMedidasSeletivas.ID,
                                                       DefaultQuestionarioRTP.SeccaoMedidasAdicionais.ID,
                                                       DefaultQuestionarioRTP.SeccaoCriteriosProgressao.ID,
                                                       DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID
                }))
            ' remover a pergunta de avaliacao quinzenal
            q.RemovePerguntaById(DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID, False)

            ' Exits before adding measure questions or the insufficiency answer.
            Exit Sub
        End If


        '' existem medidas seletivas ou adicionais
        '' 
        '' adicionar as perguntas e respostas as seccoes das medidas.

        For Each categorias In medidas.GroupBy(Function(x) x.IdCategoria)
            ' identificar a categoria das medidas e mapear para a seccao correspondente.
            Dim idcategoria = categorias.First().IdCategoria
            Dim seccao As QSeccao = Nothing

            ' Measures of any other category have no section and are skipped.
            If idcategoria = DL54_Medida_Categoria.Seletivas.ID Then
                ' seccao das medidas não universais
                seccao = q.Seccoes.Find(Function(x) x.ID = DefaultQuestionarioRTP.SeccaoMedidasSeletivas.ID)
            ElseIf idcategoria = DL54_Medida_Categoria.Adicionais.ID Then
                seccao = q.Seccoes.Find(Function(x) x.ID = DefaultQuestionarioRTP.SeccaoMedidasAdicionais.ID)
            End If

            ' garantir que a seccao existe
            If seccao Is Nothing Then
                Continue For
            End If


            ' Questions follow the measures' Ordem, which is also used as the question order.
            For Each m In categorias.OrderBy(Function(x) x.Ordem)
                ' criar as perguntas.
                Dim idpergunta = DefaultQuestionarioRTP.GetIDPerguntaMedida(m.ID)

                ' adicionar a pergunta.
                seccao.AddPergunta(idpergunta, m.Ordem, m.Descricao)

                ' adicionar as respostas, se existirem.
                If Not String.IsNullOrWhiteSpace(m.Fundamentacao) Then
                    ' Only a non-blank Fundamentacao writes an answer. Otherwise any existing
                    ' answer under that ID is kept.
                    processo.RTP.Respostas(idpergunta) = { _
                        New QResposta() With {.ID = Guid.NewGuid().ToString(), .ValorText = m.Fundamentacao} _
                        }.ToList()
                End If
            Next m

        Next categorias


        '' Se não existirem medidas seletivas, remover a seccao
        If Not msel Then
            ' Removal happens after filling. If MedidasSeletivas is false, this section is dropped
            ' even when decided selective measures were added to it.
            q.Seccoes.RemoveAll(Function(x) x.ID = DefaultQuestionarioRTP.SeccaoMedidasSeletivas.ID)
        End If


        '' Se não existirem medidas adicionais, remover tambem as seccções respetivas.
        '' certificar que remove a pergunta de avaliação.
        If Not madd Then
            ' remover todas as seccções.
            q.Seccoes.RemoveAll(Function(x) x.ID.IsIn({
                                                       DefaultQuestionarioRTP.SeccaoMedidasAdicionais.ID,
                                                       DefaultQuestionarioRTP.SeccaoCriteriosProgressao.ID,
                                                       DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID
                }))
            ' remover a pergunta de avaliacao.
            q.RemovePerguntaById(DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID, False)
        Else
            ' se não existir a avaliação de medidas quinzenal, remover a seccao de mobilização.
            If Not e.AdaptacoesSignificativas AndAlso
                    Not e.DesenvolvimentoAutonomiaPessoalSocial AndAlso
                    Not e.EnsinoEstruturado Then

                ' The mobilisation section is removed only when all three flags are false.
                q.Seccoes.RemoveAll(Function(x) x.ID = DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID)
            End If

            ' se as adaptacoes não ocorreram, remover a pergunta para avaliação.
            If Not e.AdaptacoesSignificativas Then
                ' The evaluation question depends only on AdaptacoesSignificativas, not on the
                ' other two flags.
                q.RemovePerguntaById(DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID, False)
            End If


            ' adicionar a resposta da insuficiência das medidas.
            processo.RTP.Respostas(DefaultQuestionarioRTP.SeccaoInsuficienciaMedidas.IDPergunta) = { _
                        New QResposta() With {.ID = Guid.NewGuid().ToString(), .ValorText = processo.IneficienciaMedidas} _
                        }.ToList()
        End If

    End Sub

    ''' <summary>
    ''' For each given section, every question is removed from q and added again.
    ''' </summary>
    Private Shared Sub RemoveAddPerguntas(ByRef q As DL54_Questionario, seccoes As IEnumerable(Of QSeccao))
        ' para cada secção, remover e voltar a adicionar as perguntas. 
        For Each s In seccoes
            For Each p In s.Perguntas

                q.RemoveAndAddPergunta(p, s, False)

            Next p
        Next s
    End Sub


    ''' <summary>
    ''' Always returns the default for the school year.
    ''' </summary>
    Private Shared Function LoadAtivo(anoLectivo As Integer, tipo As DL54_TipoQuestionario) As DL54_Questionario
        ' por agora retorna sempre o default. 
        Return GetQuestionarioDefault(anoLectivo, tipo)
    End Function


    ''' <summary>
    ''' Any other questionnaire type gives Nothing, which the Get functions return as is.
    ''' </summary>
    Friend Shared Function GetQuestionarioDefault(anoLectivo As Integer, tipo As DL54_TipoQuestionario) As DL54_Questionario
        ' a data de validade não é gerida.

        Select Case tipo
            Case DL54_TipoQuestionario.RTP
                Return DefaultQuestionarioRTP.GetQuestionario(anoLectivo)
            Case DL54_TipoQuestionario.PEI
                Return DefaultQuestionarioPEI.GetQuestionario(anoLectivo)
            Case DL54_TipoQuestionario.PIT
                Return DefaultQuestionarioPIT.GetQuestionario(anoLectivo)
            Case Else
                Return Nothing
        End Select

    End Function


#End Region

End Class
