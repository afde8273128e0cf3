''' <summary>
''' The default questionnaire of the individual transition plan (PIT, art. 25 of Decree-Law 54/2018).
''' DL54_QuestionarioService adds one section per internship from the internships section's Ordem on.
''' </summary>
Public Class DefaultQuestionarioPIT

    Public Class SeccaoProjetoVida
        Public Const ID As String = "PIT.ProjetoVida"
    End Class

    Public Class SeccaoEtapas
        Public Const ID As String = "PIT.Etapas"
    End Class

    Public Class SeccaoAvaliacao
        Public Const ID As String = "PIT.Avaliacao"
    End Class

    ''' <summary>
    ''' Unlike the other sections, the display name is also a constant, so code outside
    ''' GetQuestionario can use the same text.
    ''' </summary>
    Public Class SeccaoEstagios
        Public Const ID As String = "PIT.Estagios"
        Public Const NomeSeccao As String = "Experiências em contexto laboral/estágios"
    End Class

    ''' <summary>
    ''' Each call returns a new questionnaire with four sections, Ordem 1 to 4. The internships
    ''' section is last at Ordem 4, so sections added from that Ordem on follow every fixed section.
    ''' </summary>
    Public Shared Function GetQuestionario(anoLetivo As Integer) As DL54_Questionario
        Dim q As New DL54_Questionario() With {.ID = "DL54.PIT", .Tipo = DL54_TipoQuestionario.PIT, .Ordem = 3, .Titulo = "Plano Individual de Transição"}
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoProjetoVida.ID, 1, "Projeto de vida",
                             DefaultQuestionarioRTP.Pergunta("PIT.ProjetoVida.Interesses", 1, "Interesses e expectativas do aluno e da família"),
                             DefaultQuestionarioRTP.Pergunta("PIT.ProjetoVida.Objetivos", 2, "Objetivos para a vida depois da escola")))
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoEtapas.ID, 2, "Etapas e ações",
                             DefaultQuestionarioRTP.Pergunta("PIT.Etapas.Acoes", 1, "Etapas e ações para a transição para a vida pós-escolar")))
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoAvaliacao.ID, 3, "Avaliação do plano",
                             DefaultQuestionarioRTP.Pergunta("PIT.Avaliacao.Plano", 1, "Como e quando se avalia o plano")))
        ' The constant is passed instead of a literal, and Seccao copies it into the Seccao field
        ' of the observations question.
        q.Seccoes.Add(DefaultQuestionarioRTP.Seccao(SeccaoEstagios.ID, 4, SeccaoEstagios.NomeSeccao,
                             DefaultQuestionarioRTP.Pergunta("PIT.Estagios.Observacoes", 1, "Observações sobre as experiências em contexto laboral")))
        Return q
    End Function

End Class
