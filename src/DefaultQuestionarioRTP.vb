Imports InovarDal.QuestionariosCommonObjects

''' <summary>
''' The default questionnaire of the technical-pedagogical report (RTP, art. 21 of Decree-Law 54/2018).
''' The measure sections get one question per decided measure (DL54_QuestionarioService).
''' </summary>
Public Class DefaultQuestionarioRTP

    Public Class SeccaoCaracterizacao
        Public Const ID As String = "RTP.Caracterizacao"
    End Class

    Public Class SeccaoMedidasSeletivas
        Public Const ID As String = "RTP.MedidasSeletivas"
    End Class

    Public Class SeccaoMedidasAdicionais
        Public Const ID As String = "RTP.MedidasAdicionais"
    End Class

    Public Class SeccaoInsuficienciaMedidas
        Public Const ID As String = "RTP.InsuficienciaMedidas"
        Public Const IDPergunta As String = "RTP.InsuficienciaMedidas.Fundamentacao"
    End Class

    Public Class SeccaoCriteriosProgressao
        Public Const ID As String = "RTP.CriteriosProgressao"
    End Class

    Public Class SeccaoMobilizacaoMedidas
        Public Const ID As String = "RTP.MobilizacaoMedidas"
    End Class

    Public Class SeccaoAdaptacoesAvaliacao
        Public Const ID As String = "RTP.AdaptacoesAvaliacao"
    End Class

    Public Class SeccaoReducaoTurma
        Public Const ID As String = "RTP.ReducaoTurma"
        Public Const IDperguntaSimNao As String = "RTP.ReducaoTurma.SimNao"
    End Class

    Public Class SeccaoMonitorizacao
        Public Const ID As String = "RTP.Monitorizacao"
    End Class

    ''' <summary>
    ''' This is a question ID, not a section ID. It names the second question of
    ''' SeccaoMonitorizacao, kept as a constant so that answer can be looked up directly.
    ''' </summary>
    Public Class PerguntaMonitorizacaoAvaliacaoPEI
        Public Const ID As String = "RTP.Monitorizacao.AvaliacaoPEI"
    End Class

    ''' <summary>
    ''' The question id of a process measure's row (its operationalisation in the RTP).
    ''' </summary>
    Public Shared Function GetIDPerguntaMedida(idProcessoMedida As Integer) As String
        ' Joins the prefix and the integer. For example, process measure 57 gives "RTP.Medida.57".
        ' The ID does not name a section, so the same form serves rows in both measure sections,
        ' and it is unique only as far as idProcessoMedida is.
        Return "RTP.Medida." & idProcessoMedida
    End Function

    ''' <summary>
    ''' Each call builds a new questionnaire with new sections and questions: nine sections numbered
    ''' 1 to 9, with questions numbered from 1 in each.
    ''' </summary>
    Public Shared Function GetQuestionario(anoLetivo As Integer) As DL54_Questionario
        Dim q As New DL54_Questionario() With {.ID = "DL54.RTP", .Tipo = DL54_TipoQuestionario.RTP, .Ordem = 1, .Titulo = "Relatório Técnico-Pedagógico"}
        q.Seccoes.Add(Seccao(SeccaoCaracterizacao.ID, 1, "Caracterização do aluno",
                             Pergunta("RTP.Caracterizacao.Potencialidades", 1, "Potencialidades, interesses e necessidades do aluno"),
                             Pergunta("RTP.Caracterizacao.Fatores", 2, "Fatores que facilitam e fatores que dificultam a aprendizagem")))
        ' The ParamArray receives no questions here, so both measure sections start with an empty
        ' Perguntas list.
        q.Seccoes.Add(Seccao(SeccaoMedidasSeletivas.ID, 2, "Medidas seletivas: fundamentação e operacionalização"))
        q.Seccoes.Add(Seccao(SeccaoMedidasAdicionais.ID, 3, "Medidas adicionais: fundamentação e operacionalização"))
        q.Seccoes.Add(Seccao(SeccaoInsuficienciaMedidas.ID, 4, "Insuficiência das medidas universais e seletivas",
                             Pergunta(SeccaoInsuficienciaMedidas.IDPergunta, 1, "Razões por que as medidas universais e seletivas não bastam")))
        q.Seccoes.Add(Seccao(SeccaoCriteriosProgressao.ID, 5, "Progressão e certificação",
                             Pergunta("RTP.CriteriosProgressao.Criterios", 1, "Critérios de progressão e de certificação")))
        q.Seccoes.Add(Seccao(SeccaoMobilizacaoMedidas.ID, 6, "Mobilização das medidas adicionais",
                             Pergunta("RTP.MobilizacaoMedidas.Apoio", 1, "Tempo na turma e no centro de apoio à aprendizagem"),
                             Pergunta("RTP.MobilizacaoMedidas.Recursos", 2, "Articulação com os recursos específicos de apoio")))
        q.Seccoes.Add(Seccao(SeccaoAdaptacoesAvaliacao.ID, 7, "Adaptações ao processo de avaliação",
                             Pergunta("RTP.AdaptacoesAvaliacao.Adaptacoes", 1, "Adaptações a aplicar nas provas e na avaliação")))
        ' The yes/no question comes first (Ordem 1) and the free-text reason second (Ordem 2).
        q.Seccoes.Add(Seccao(SeccaoReducaoTurma.ID, 8, "Redução de turma",
                             SimNao(SeccaoReducaoTurma.IDperguntaSimNao, 1, "O aluno precisa de uma turma reduzida?"),
                             Pergunta("RTP.ReducaoTurma.Fundamentacao", 2, "Razão da redução")))
        q.Seccoes.Add(Seccao(SeccaoMonitorizacao.ID, 9, "Monitorização e avaliação",
                             Pergunta("RTP.Monitorizacao.Procedimentos", 1, "Como e quando se avalia a eficácia das medidas"),
                             Pergunta(PerguntaMonitorizacaoAvaliacaoPEI.ID, 2, "Avaliação do programa educativo individual")))
        Return q
    End Function

    ''' <summary>
    ''' Sets each question's Seccao to the section's display name (nome), not its ID, changing the
    ''' passed QPergunta in place before adding it. Questions are added in argument order, and their
    ''' own Ordem is not compared with that order. A question passed to two sections would keep the
    ''' second name.
    ''' </summary>
    Friend Shared Function Seccao(id As String, ordem As Integer, nome As String, ParamArray perguntas As QPergunta()) As QSeccao
        Dim s As New QSeccao() With {.ID = id, .Ordem = ordem, .Nome = nome}
        For Each p In perguntas
            p.Seccao = nome
            s.Perguntas.Add(p)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Sets only ID, Ordem and Texto. TipoDeResposta keeps whatever QPergunta starts with, and
    ''' SimNao is the only builder here that changes it.
    ''' </summary>
    Friend Shared Function Pergunta(id As String, ordem As Integer, texto As String) As QPergunta
        Return New QPergunta() With {.ID = id, .Ordem = ordem, .Texto = texto}
    End Function

    ''' <summary>
    ''' Reuses Pergunta and then makes a single-choice question with two options in this order: ID
    ''' "1" shown as Sim and ID "0" shown as Não. A stored answer of "1" therefore means yes.
    ''' </summary>
    Friend Shared Function SimNao(id As String, ordem As Integer, texto As String) As QPergunta
        Dim p = Pergunta(id, ordem, texto)
        p.TipoDeResposta = QTipoDeResposta.EscolhaUnica
        p.OpcoesDeResposta.Add(New QOpcaoResposta() With {.ID = "1", .Valor = "Sim"})
        p.OpcoesDeResposta.Add(New QOpcaoResposta() With {.ID = "0", .Valor = "Não"})
        Return p
    End Function

End Class
