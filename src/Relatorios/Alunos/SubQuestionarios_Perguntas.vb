Namespace Global.Relatorios.Alunos

    ''' <summary>
    ''' The answered questions of a questionnaire, grouped by section in the given order.
    ''' </summary>
    Public Class SubQuestionarios_Perguntas
        Inherits Telerik.Reporting.Report

        ''' <summary>
        ''' One question to print. A section heading is emitted whenever SeccaoPergunta differs from
        ''' the previous entry's, so entries must arrive grouped by section or a section's heading
        ''' repeats.
        ''' </summary>
        Public Class Formula
            Public Property SeccaoPergunta As String
            Public Property Pergunta As String
            Public Property Respostas As New List(Of Resposta)
            Public Property Ordem As Integer
            Public Property OpcoesResposta As New List(Of OpcaoResposta)
            Public Property TipoResposta As Integer
            ''' <summary>False prints the question with its options unmarked.</summary>
            Public Property PreencherRespostas As Boolean
        End Class

        Public Class Resposta
            Public Property ValorTexto As String
            Public Property ValorTextoLivre As String
        End Class

        Public Class OpcaoResposta
            Public Property Opcao As String
            Public Property AceitaTextoLivre As Boolean
        End Class

        Public Sub New(perguntas As List(Of Formula))
            Name = "SubQuestionarios_Perguntas"
            Dim seccao As String = Nothing
            For Each f In perguntas
                ' VB compares a Nothing string as equal to "", so a first question with no section
                ' gets no heading. After that, a heading is added each time the section differs
                ' from the previous question's: sections A, A, B, A give the headings A, B, A.
                If f.SeccaoPergunta <> seccao Then
                    seccao = f.SeccaoPergunta
                    AddTexto("seccao", seccao)
                End If
                If Not String.IsNullOrEmpty(f.Pergunta) Then AddTexto("pergunta", f.Pergunta)
                ' With PreencherRespostas False the list is empty, so every option prints as "[ ]
                ' ..." and a question without options prints no answer lines.
                Dim respostas = If(f.PreencherRespostas, f.Respostas, New List(Of Resposta))
                If f.OpcoesResposta.Any() Then
                    ' Choice questions list every option, marking those answered.
                    For Each o In f.OpcoesResposta
                        ' Matching uses the exact text. When two answers carry the same text, only
                        ' the first is used, and answers that match no option are never printed.
                        Dim r = respostas.FirstOrDefault(Function(x) x.ValorTexto = o.Opcao)
                        Dim livre = If(r IsNot Nothing AndAlso o.AceitaTextoLivre AndAlso Not String.IsNullOrEmpty(r.ValorTextoLivre), ": " & r.ValorTextoLivre, "")
                        ' Each option becomes one line, such as "[X] Outro: texto" when answered
                        ' with free text, or "[ ] Outro" when not answered.
                        AddTexto("opcao", String.Format("[{0}] {1}{2}", If(r Is Nothing, " ", "X"), o.Opcao, livre))
                    Next
                Else
                    ' Questions without options print one line per answer, holding its ValorTexto.
                    For Each r In respostas
                        AddTexto("resposta", r.ValorTexto)
                    Next
                End If
            Next
        End Sub

        Private Sub AddTexto(nome As String, texto As String)
            ' The box name is the kind of line, so several boxes share the same Name.
            Items.Add(New Telerik.Reporting.TextBox() With {.Name = nome, .Value = texto})
        End Sub

    End Class

End Namespace
