Namespace Global.InovarDal.QuestionariosCommonObjects

    ''' <summary>
    ''' A questionnaire: its sections, each with its questions.
    ''' </summary>
    Public Class QQuestionario
        Public Property ID As String
        Public Property Titulo As String
        Public Property Ordem As Integer
        Public Property Seccoes As New List(Of QSeccao)

        Public Function GetSeccaoByID(id As String) As QSeccao
            Return Seccoes.Find(Function(s) s.ID = id)
        End Function

        ''' <summary>
        ''' The questions with the given ids, in section and question order.
        ''' </summary>
        Public Function GetPerguntas(ids As IEnumerable(Of String)) As List(Of QPergunta)
            Return (From s In Seccoes.OrderBy(Function(x) x.Ordem) From p In s.Perguntas.OrderBy(Function(x) x.Ordem)
                    Where ids.Contains(p.ID) Select p).ToList()
        End Function

        ''' <summary>
        ''' Writes each section's name into its questions' Seccao.
        ''' </summary>
        Public Sub UpdateNomeSeccaoPerguntas()
            For Each s In Seccoes
                For Each p In s.Perguntas
                    p.Seccao = s.Nome
                Next
            Next
        End Sub

        ''' <summary>
        ''' Removes the question from every section; with removerSeccaoVazia, a section left without
        ''' questions goes too. True when a question was removed.
        ''' </summary>
        Public Function RemovePerguntaById(id As String, removerSeccaoVazia As Boolean) As Boolean
            Dim removida = False
            For Each s In Seccoes
                If s.Perguntas.RemoveAll(Function(p) p.ID = id) > 0 Then removida = True
            Next
            If removida AndAlso removerSeccaoVazia Then Seccoes.RemoveAll(Function(s) Not s.Perguntas.Any())
            Return removida
        End Function

        ''' <summary>
        ''' Moves the question into the given section (added to the questionnaire when missing).
        ''' </summary>
        Public Sub RemoveAndAddPergunta(p As QPergunta, s As QSeccao, removerSeccaoVazia As Boolean)
            RemovePerguntaById(p.ID, removerSeccaoVazia)
            Dim destino = If(GetSeccaoByID(s.ID), s)
            If Not Seccoes.Contains(destino) Then Seccoes.Add(destino)
            destino.Perguntas.RemoveAll(Function(x) x.ID = p.ID)
            destino.Perguntas.Add(p)
        End Sub

    End Class

    Public Class QSeccao
        Public Property ID As String
        Public Property Nome As String
        Public Property Ordem As Integer
        Public Property Perguntas As New List(Of QPergunta)

        Public Function AddPergunta(id As String, ordem As Integer, texto As String) As QPergunta
            Dim p As New QPergunta() With {.ID = id, .Ordem = ordem, .Texto = texto, .Seccao = Nome}
            Perguntas.Add(p)
            Return p
        End Function
    End Class

    Public Enum QTipoDeResposta
        Texto = 1
        EscolhaUnica = 2
        EscolhaMultipla = 3
    End Enum

    Public Class QPergunta
        Public Property ID As String
        Public Property Texto As String
        Public Property Ordem As Integer
        ''' <summary>Name of the section holding the question.</summary>
        Public Property Seccao As String
        Public Property TipoDeResposta As QTipoDeResposta = QTipoDeResposta.Texto
        Public Property OpcoesDeResposta As New List(Of QOpcaoResposta)
        Public Property MostrarTextoImpressoes As Boolean = True
    End Class

    Public Class QOpcaoResposta
        Public Property ID As String
        Public Property Valor As String
        Public Property AceitaTextoLivre As Boolean
    End Class

    Public Class QResposta
        ''' <summary>The chosen option's ID, or a new id for a text answer.</summary>
        Public Property ID As String
        Public Property ValorText As String
        Public Property ValorTextoLivre As String
    End Class

    ''' <summary>
    ''' The answers to a questionnaire: question ID -> its answers.
    ''' </summary>
    Public Class QQuestionarioRespostas
        Public Property Respostas As New Dictionary(Of String, List(Of QResposta))

        Public Function ExisteResposta(idPergunta As String, valor As String) As Boolean
            Return ExisteResposta(idPergunta, valor, StringComparison.Ordinal)
        End Function

        Public Function ExisteRespostaIgnoreCase(idPergunta As String, valor As String) As Boolean
            Return ExisteResposta(idPergunta, valor, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function ExisteResposta(idPergunta As String, valor As String, comparacao As StringComparison) As Boolean
            Dim l As List(Of QResposta) = Nothing
            If Respostas Is Nothing OrElse Not Respostas.TryGetValue(idPergunta, l) OrElse l Is Nothing Then Return False
            Return l.Any(Function(r) String.Equals(r.ValorText, valor, comparacao))
        End Function
    End Class

End Namespace
