''' <summary>
''' The default questionnaire of the individual educational programme (PEI, art. 24 of Decree-Law 54/2018).
''' </summary>
Public Class DefaultQuestionarioPEI

    ''' <summary>
    ''' Each section class holds the ID that GetQuestionario passes to Seccao, so code that reads
    ''' answers can find a section without repeating the string.
    ''' </summary>
    Public Class SeccaoAdaptacoesCurriculares
        Public Const ID As String = "PEI.AdaptacoesCurriculares"
    End Class

    Public Class SeccaoEstrategias
        Public Const ID As String = "PEI.Estrategias"
    End Class

    ''' <summary>
    ''' IDperguntaSimNao names this section's yes/no question, which is built with SimNao, so its
    ''' answer is the option ID "1" or "0".
    ''' </summary>
    Public Class SeccaoPlanoSaudeInvidual
        Public Const ID As String = "PEI.PlanoSaudeIndividual"
        Public Const IDperguntaSimNao As String = "PEI.PlanoSaudeIndividual.SimNao"
    End Class

    Public Class SeccaoPIT
        Public Const ID As String = "PEI.PIT"
        Public Const IDperguntaSimNao As String = "PEI.PIT.SimNao"
    End Class

    Public Class SeccaoAvaliacao
        Public Const ID As String = "PEI.Avaliacao"
    End Class

    ''' <summary>
    ''' Each call builds a new questionnaire with five sections, Ordem 1 to 5. The questions in each
    ''' section are numbered again from 1.
    ''' </summary>
    Public Shared Function GetQuestionario(anoLetivo As Integer) As DL54_Questionario
        ' Ordem 2 places this between the RTP (Ordem 1) and the PIT (Ordem 3) when the three are
        ' sorted by Ordem.
        Dim q As New DL54_Questionario() With {.ID = "DL54.PEI", .Tipo = DL54_TipoQuestionario.PEI, .Ordem = 2, .Titulo = "Programa Educativo Individual"}
        ' The builders are Friend members of DefaultQuestionarioRTP. Seccao stamps each question
        ' with this section's display name as it adds it.
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoAdaptacoesCurriculares.ID, 1, "Adaptações curriculares significativas",
                             DefaultQuestionarioRTP.Pergunta("PEI.AdaptacoesCurriculares.Disciplinas", 1, "Disciplinas e áreas com adaptações curriculares significativas"),
                             DefaultQuestionarioRTP.Pergunta("PEI.AdaptacoesCurriculares.Competencias", 2, "Competências e aprendizagens a desenvolver")))
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoEstrategias.ID, 2, "Estratégias de ensino e de avaliação",
                             DefaultQuestionarioRTP.Pergunta("PEI.Estrategias.Ensino", 1, "Estratégias de ensino"),
                             DefaultQuestionarioRTP.Pergunta("PEI.Estrategias.Avaliacao", 2, "Adaptações ao processo de avaliação")))
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoPlanoSaudeInvidual.ID, 3, "Plano de saúde individual",
                             DefaultQuestionarioRTP.SimNao(SeccaoPlanoSaudeInvidual.IDperguntaSimNao, 1, "O aluno tem plano de saúde individual?"),
                             DefaultQuestionarioRTP.Pergunta("PEI.PlanoSaudeIndividual.Articulacao", 2, "Articulação com a equipa de saúde escolar")))
        ' This section holds only the yes/no question, so an answer's ID ties it to the section
        ' through SeccaoPIT.IDperguntaSimNao.
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoPIT.ID, 4, "Plano individual de transição",
                             DefaultQuestionarioRTP.SimNao(SeccaoPIT.IDperguntaSimNao, 1, "O aluno tem plano individual de transição?")))
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoAvaliacao.ID, 5, "Avaliação do programa",
                             DefaultQuestionarioRTP.Pergunta("PEI.Avaliacao.Implementacao", 1, "Como e quando se avalia a aplicação do programa")))
        Return q
    End Function

End Class
