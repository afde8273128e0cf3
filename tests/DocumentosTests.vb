Imports System.Text
Imports InovarDal.QuestionariosCommonObjects
Imports InovarServices
Imports DL54.Reports

''' <summary>The RTP, PEI and PIT questionnaires of a process, and its documents (EB209f/g/h).</summary>
Public Class DocumentosTests

    Public Sub New()
        TestDb.Reset()
    End Sub

    ''' <summary>
    ''' A student in class 7A of 2023 and a process (id 1) with one universal, one selective, one
    ''' additional (significant adaptations) and the PIT measure decided, its RTP, PEI and PIT answers,
    ''' a responsible of each kind and one internship.
    ''' </summary>
    Private Shared Function GravaProcesso(aprovadoEE As Boolean) As Integer
        ' The single @ee parameter sets rtpaprovadoporee, and it is the only difference between
        ' the two fixtures. The rows inserted without keys are referred to by number from here on:
        ' signalling 1, process 1, and measures 1 to 4 in insert order. Measures 2 and 3 carry a
        ' justification; measures 1 and 4 do not.
        TestDb.Exec("INSERT INTO aluno (pk_aluno, nome, numeroprocesso, datanascimento) VALUES (10, 'Maria Sousa', 123, '2008-05-04');
            INSERT INTO escola (pk_escola, nome, nomeorgaogestao) VALUES (1, 'Escola Básica do Teste', 'Ana Diretora');
            INSERT INTO regular.ano (pk_ano, nome, nivelensino) VALUES (7, '7.º ano', 'Ensino básico');
            INSERT INTO regular.turma (pk_turma, anolectivo, fk_professordirectorturma, nome, fk_ano, fk_escola) VALUES (100, 2023, 0, '7A', 7, 1);
            INSERT INTO regular.matricula (pk_matricula, fk_aluno, fk_turma, fk_situacaodamatricula, numeroordemturma, nomeencarregadoeducacao) VALUES (1000, 10, 100, 1, 5, 'João Sousa');
            INSERT INTO dl54_medida (idcategoria, descricao, oficial, ativa, ordem, codigointerno, anoletivo) VALUES
                (1, 'Acomodações curriculares', true, true, 2, 2, 2023), (2, 'Apoio psicopedagógico', true, true, 3, 8, 2023),
                (3, 'Adaptações curriculares significativas', true, true, 2, 12, 2023), (3, 'Plano individual de transição', true, true, 3, 13, 2023);
            INSERT INTO dl54_sinalizacao (idaluno, anoletivo, data) VALUES (10, 2023, '2023-10-02');
            INSERT INTO dl54_processo (idsinalizacao, idaluno, anoletivo, ativo, ineficienciamedidas, homologacao, rtpaprovadoporee, rtp, pei, pit)
                VALUES (1, 10, 2023, true, 'O apoio em sala não basta.', '2023-11-20', @ee, true, true, true);
            INSERT INTO dl54_processomedidas (idprocesso, idmedida, proposta, decidida, fundamentacao) VALUES
                (1, 1, true, true, NULL), (1, 2, true, true, 'Apoio semanal da psicóloga.'), (1, 3, true, true, 'Currículo adaptado a Português.'), (1, 4, true, true, NULL);
            INSERT INTO dl54_responsavel (idtipo, idprocesso, nome, funcao) VALUES (1, 1, 'Rui Costa', 'Português'), (2, 1, 'Eva Lima', 'Psicóloga');
            INSERT INTO dl54_estagio (idprocesso, local, atividades, competencias, calendarizacao, responsavel)
                VALUES (1, 'Oficina Silva', 'Atendimento', 'Autonomia', 'Terças de manhã', 'Sr. Silva');", "ee", aprovadoEE)
        ' The RTP sheet gets a date and a "Sim" answer to the class-reduction question;
        ' QuestionarioRTP_DoProcessoGravado later reads both back from the loaded process.
        Dim rtp As New DL54_QuestionarioRespostas(DL54_TipoQuestionario.RTP, 1, 10, 2023, "DL54.RTP") With {.Data = New Date(2023, 11, 10)}
        rtp.Respostas(DefaultQuestionarioRTP.SeccaoReducaoTurma.IDperguntaSimNao) = {New QResposta With {.ID = "1", .ValorText = "Sim"}}.ToList()
        Dim pei As New DL54_QuestionarioRespostas(DL54_TipoQuestionario.PEI, 1, 10, 2023, "DL54.PEI")
        pei.Respostas("PEI.Estrategias.Ensino") = {New QResposta With {.ID = "a", .ValorText = "Tarefas curtas com apoio visual."}}.ToList()
        Dim pit As New DL54_QuestionarioRespostas(DL54_TipoQuestionario.PIT, 1, 10, 2023, "DL54.PIT")
        pit.Respostas("PIT.ProjetoVida.Interesses") = {New QResposta With {.ID = "b", .ValorText = "Gosta de cozinhar."}}.ToList()
        ' Each sheet is saved through the service rather than by SQL, so the stored rows are in
        ' whatever form the service writes and reads back.
        For Each r In {rtp, pei, pit}
            QuestionarioRespostas_Service.Save(r)
        Next
        ' Three rows for process 1 show that each save stored its own row and none replaced
        ' another type's sheet.
        Assert.Equal(3L, TestDb.Scalar("SELECT count(*) FROM dl54_questionariorespostas WHERE idprocesso = 1"))
        ' The id is returned as the constant 1, matching the numbering the inserts above rely on,
        ' not read back from the database.
        Return 1
    End Function

    ''' <summary>A process of 2023 held in memory; the measures' state follows the decided ones.</summary>
    Private Shared Function Processo(ParamArray medidas As DL54_ProcessoMedidas()) As DL54_ProcessoCompleto
        ' Id 5 matches the process id that Medida gives every measure. IneficienciaMedidas is set
        ' on every process, so the tests can see when it is, or is not, copied into the RTP.
        Dim p As New DL54_ProcessoCompleto With {.Id = 5, .Sinalizacao = New DL54.DL54_Sinalizacao(1, 2023, 10, Date.Today, 0, 0),
            .Medidas = medidas.ToList(), .IneficienciaMedidas = "Não bastam."}
        ' Only decided measures count, so a selective measure that is only proposed leaves
        ' MedidasSeletivas false. The other EstadoMedidas flags keep their defaults unless a test
        ' sets them by hand.
        p.EstadoMedidas.MedidasSeletivas = medidas.Any(Function(m) m.Decidida AndAlso m.IdCategoria = 2)
        p.EstadoMedidas.MedidasAdicionais = medidas.Any(Function(m) m.Decidida AndAlso m.IdCategoria = 3)
        Return p
    End Function

    Private Shared Function Medida(id As Integer, idCategoria As Integer, decidida As Boolean, Optional fundamentacao As String = Nothing) As DL54_ProcessoMedidas
        ' The measure's Id is the argument, so its RTP question id follows it: Medida(2, ...)
        ' gives "RTP.Medida.2". Its text is "Medida " & id, e.g. "Medida 4". The other arguments
        ' are fixed or derived from id, and no test reads them.
        Return New DL54_ProcessoMedidas(id, 5, True, decidida, 100 + id, idCategoria, fundamentacao, id, "Medida " & id)
    End Function

    ''' <summary>
    ''' Section ids in questionnaire order, so presence checks and whole-list comparisons can be
    ''' made against the section constants.
    ''' </summary>
    Private Shared Function Seccoes(q As QQuestionario) As List(Of String)
        Return q.Seccoes.Select(Function(s) s.ID).ToList()
    End Function

    ''' <summary>
    ''' Searches the whole questionnaire, so a question counts whichever section holds it.
    ''' </summary>
    Private Shared Function TemPergunta(q As QQuestionario, id As String) As Boolean
        Return q.GetPerguntas({id}).Any()
    End Function

    <Fact>
    Public Sub QuestionarioRTP_DoProcessoGravado()
        ' Loads the stored fixture, so the answers come from the saved sheet while the measure
        ' questions come from the decided measures.
        Dim p = DL54_Service.GetProcessoCompletoById(GravaProcesso(True))
        Dim q = DL54_QuestionarioService.GetQuestionarioRTP(p)

        Dim seletivas = q.GetSeccaoByID(DefaultQuestionarioRTP.SeccaoMedidasSeletivas.ID)
        ' Of the decided measures, only the one in category 2 appears in the selective section.
        Assert.Equal({"Apoio psicopedagógico"}, seletivas.Perguntas.Select(Function(x) x.Texto))
        ' The question id is built from the process-measure row's Id, not from the catalogue
        ' IdMedida, hence the lookup through p.Medidas.
        Dim idPergunta = DefaultQuestionarioRTP.GetIDPerguntaMedida(p.Medidas.Single(Function(m) m.IdMedida = 2).Id)
        Assert.Equal(idPergunta, seletivas.Perguntas(0).ID)
        ' The measure's justification is prefilled as its answer.
        Assert.Equal("Apoio semanal da psicóloga.", p.RTP.Respostas(idPergunta).Single().ValorText)
        ' The stored answers came back with the row; the insufficiency answer is the process's text.
        Assert.True(p.RTP.ExisteResposta(DefaultQuestionarioRTP.SeccaoReducaoTurma.IDperguntaSimNao, "Sim"))
        Assert.Equal(New Date(2023, 11, 10), p.RTP.Data.Value)
        Assert.Equal("O apoio em sala não basta.", p.RTP.Respostas(DefaultQuestionarioRTP.SeccaoInsuficienciaMedidas.IDPergunta).Single().ValorText)
        ' The fixture decides the significant-adaptations measure, and the loaded process then
        ' shows the mobilisation section and the PEI evaluation question, as
        ' QuestionarioRTP_ComAdaptacoesSignificativas gets by setting the flag by hand.
        Assert.Contains(DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID, Seccoes(q))
        Assert.True(TemPergunta(q, DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID))
    End Sub

    <Fact>
    Public Sub QuestionarioRTP_SoSeletivasOuSemMedidas()
        ' One decided universal measure, one decided selective measure and one selective measure
        ' that is only proposed; no additional measure.
        Dim p = Processo(Medida(1, 1, True, "U"), Medida(2, 2, True, "Apoio tutorial."), Medida(3, 2, False, "Proposta"))
        Dim q = DL54_QuestionarioService.GetQuestionarioRTP(p)

        ' Processo sets no RTP sheet; after the call p.RTP exists, is of RTP type and is tied to
        ' process 5.
        Assert.Equal(DL54_TipoQuestionario.RTP, CType(p.RTP.Tipo, DL54_TipoQuestionario))
        Assert.Equal(5, p.RTP.IdProcesso)
        ' Only the decided selective measure becomes a question.
        Dim s = q.GetSeccaoByID(DefaultQuestionarioRTP.SeccaoMedidasSeletivas.ID)
        Assert.Equal({"RTP.Medida.2"}, s.Perguntas.Select(Function(x) x.ID))
        Assert.Equal("Apoio tutorial.", p.RTP.Respostas("RTP.Medida.2").Single().ValorText)
        ' With no decided additional measure, the additional-measures, progression-criteria and
        ' mobilisation sections are all left out.
        For Each id In {DefaultQuestionarioRTP.SeccaoMedidasAdicionais.ID, DefaultQuestionarioRTP.SeccaoCriteriosProgressao.ID, DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID}
            Assert.DoesNotContain(id, Seccoes(q))
        Next
        Assert.False(TemPergunta(q, DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID))
        ' IneficienciaMedidas is set here, yet it gives no answer without a decided additional
        ' measure (compare QuestionarioRTP_ComAdicionais).
        Assert.False(p.RTP.Respostas.ContainsKey(DefaultQuestionarioRTP.SeccaoInsuficienciaMedidas.IDPergunta))

        ' No selective or additional measure decided: both measure sections go too.
        p = Processo(Medida(1, 1, True), Medida(3, 2, False))
        ' The process is rebuilt, so this questionnaire and its sheet start fresh.
        q = DL54_QuestionarioService.GetQuestionarioRTP(p)
        Assert.DoesNotContain(DefaultQuestionarioRTP.SeccaoMedidasSeletivas.ID, Seccoes(q))
        Assert.DoesNotContain(DefaultQuestionarioRTP.SeccaoMedidasAdicionais.ID, Seccoes(q))
        ' The class-reduction section stays even when no measure section does.
        Assert.Contains(DefaultQuestionarioRTP.SeccaoReducaoTurma.ID, Seccoes(q))
        ' The only decided measure is universal and unjustified, so the sheet gets no answers at
        ' all.
        Assert.Empty(p.RTP.Respostas)
    End Sub

    <Fact>
    Public Sub QuestionarioRTP_ComAdicionais()
        Dim p = Processo(Medida(4, 3, True, "Sala de apoio."))
        Dim q = DL54_QuestionarioService.GetQuestionarioRTP(p)

        Assert.DoesNotContain(DefaultQuestionarioRTP.SeccaoMedidasSeletivas.ID, Seccoes(q))
        ' Additional-measure questions take the measure's text as their wording.
        Assert.Equal({"Medida 4"}, q.GetSeccaoByID(DefaultQuestionarioRTP.SeccaoMedidasAdicionais.ID).Perguntas.Select(Function(x) x.Texto))
        Assert.Contains(DefaultQuestionarioRTP.SeccaoCriteriosProgressao.ID, Seccoes(q))
        ' Without significant adaptations, structured teaching or autonomy, no mobilisation section nor PEI evaluation.
        Assert.DoesNotContain(DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID, Seccoes(q))
        Assert.False(TemPergunta(q, DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID))
        ' With an additional measure decided, the process's IneficienciaMedidas text becomes the
        ' insufficiency answer.
        Assert.Equal("Não bastam.", p.RTP.Respostas(DefaultQuestionarioRTP.SeccaoInsuficienciaMedidas.IDPergunta).Single().ValorText)
    End Sub

    <Fact>
    Public Sub QuestionarioRTP_ComAdaptacoesSignificativas()
        Dim p = Processo(Medida(4, 3, True))
        ' Set before the call, because the questionnaire is built from the flags as they are at
        ' that moment.
        p.EstadoMedidas.AdaptacoesSignificativas = True
        Dim q = DL54_QuestionarioService.GetQuestionarioRTP(p)
        Assert.Contains(DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID, Seccoes(q))
        Assert.True(TemPergunta(q, DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID))
        ' A measure with no justification gets its question but no answer.
        Assert.True(TemPergunta(q, "RTP.Medida.4"))
        Assert.False(p.RTP.Respostas.ContainsKey("RTP.Medida.4"))

        ' Structured teaching keeps the mobilisation section, but the PEI evaluation goes.
        p = Processo(Medida(4, 3, True))
        ' A fresh process, so AdaptacoesSignificativas is back to false and only EnsinoEstruturado
        ' is set.
        p.EstadoMedidas.EnsinoEstruturado = True
        q = DL54_QuestionarioService.GetQuestionarioRTP(p)
        Assert.Contains(DefaultQuestionarioRTP.SeccaoMobilizacaoMedidas.ID, Seccoes(q))
        Assert.False(TemPergunta(q, DefaultQuestionarioRTP.PerguntaMonitorizacaoAvaliacaoPEI.ID))
    End Sub

    <Fact>
    Public Sub QuestionarioPEI_ComESemPIT()
        Dim p = Processo(Medida(4, 3, True))
        ' TemPIT true is expected to show up as a "Sim" answer to the PEI's PIT question.
        p.TemPIT = True
        Dim q = DL54_QuestionarioService.GetQuestionarioPEI(p)
        Dim pei = p.PEI
        Assert.Equal(DL54_TipoQuestionario.PEI, CType(pei.Tipo, DL54_TipoQuestionario))
        Assert.True(TemPergunta(q, DefaultQuestionarioPEI.SeccaoPlanoSaudeInvidual.IDperguntaSimNao))
        Assert.True(pei.ExisteResposta(DefaultQuestionarioPEI.SeccaoPIT.IDperguntaSimNao, "Sim"))

        ' The answer follows TemPIT on every call; the answer sheet is kept.
        p.TemPIT = False
        ' The result is discarded; the call is made for its effect on p.PEI.
        DL54_QuestionarioService.GetQuestionarioPEI(p)
        Assert.Same(pei, p.PEI)
        ' Exactly one "Não" item shows the earlier "Sim" was replaced, not appended to.
        Assert.Equal({"Não"}, pei.Respostas(DefaultQuestionarioPEI.SeccaoPIT.IDperguntaSimNao).Select(Function(r) r.ValorText))
    End Sub

    <Fact>
    Public Sub QuestionarioPIT_ComEstagios()
        Dim p = Processo(Medida(4, 3, True))
        ' The first internship has every field; the second has only place and activities.
        p.Estagios.Add(New DL54.DL54_Estagio With {.Local = "Oficina", .Atividades = "Reparações", .Competencias = "Rigor", .Calendarizacao = "Terças", .Responsavel = "Sr. Silva"})
        p.Estagios.Add(New DL54.DL54_Estagio With {.Local = "Cantina", .Atividades = "Cozinha"})
        ' The base 2023 PIT questionnaire gives the order of its internships section; the
        ' generated sections are expected to take that order and the next one.
        Dim ordem = DefaultQuestionarioPIT.GetQuestionario(2023).GetSeccaoByID(DefaultQuestionarioPIT.SeccaoEstagios.ID).Ordem

        ' True asks for the internships to be filled in: one section per internship, named after
        ' its place, in list order.
        Dim q = DL54_QuestionarioService.GetQuestionarioPIT(p, True)
        Dim novas = q.Seccoes.Where(Function(s) s.Nome.StartsWith("Experiência em contexto laboral/estágio - ")).ToList()
        Assert.Equal({"Experiência em contexto laboral/estágio - Oficina", "Experiência em contexto laboral/estágio - Cantina"}, novas.Select(Function(s) s.Nome))
        Assert.Equal({ordem, ordem + 1}, novas.Select(Function(s) s.Ordem))
        Dim perguntas = novas(0).Perguntas
        Assert.Equal({"Atividades", "Competências a adquirir", "Calendarização", "Responsável pelo acompanhamento"}, perguntas.Select(Function(x) x.Texto))
        ' Each question's answer is the matching internship field, keyed by question id in p.PIT.
        Assert.Equal({"Reparações", "Rigor", "Terças", "Sr. Silva"}, perguntas.Select(Function(x) p.PIT.Respostas(x.ID).Single().ValorText))

        ' Without filling, the internships add nothing.
        Dim semEstagios = DL54_QuestionarioService.GetQuestionarioPIT(p, False)
        ' With False the section list equals the base questionnaire's, even though p.Estagios
        ' holds two entries.
        Assert.Equal(Seccoes(DefaultQuestionarioPIT.GetQuestionario(2023)), Seccoes(semEstagios))
    End Sub

    <Fact>
    Public Sub Documentos_DoProcessoComRTPPEIPIT()
        Dim id = GravaProcesso(True)
        ' With the flag True, the documents depend on the guardian's approval of the RTP (see
        ' Documentos_NaoAprovadoPeloEE). They come in the order RTP, PEI, PIT.
        Dim rr = EB209f.GetAllReports(id, True)
        Assert.Equal("RTP,PEI,PIT", String.Join(",", rr.Select(Function(r) r.Tipo)))

        ' The PDF bytes are read as UTF-8 text only so the titles and values can be searched; the
        ' assertions below hold only if the output carries them in that form.
        Dim texto = Encoding.UTF8.GetString(EB209f.GetAllReportsAsByteArray(id, True, InovarMais.Core.Shared.DownloadContentType.PDF))
        Dim f = texto.IndexOf("EB209f - Relatório Técnico-Pedagógico")
        Dim g = texto.IndexOf("EB209g - Programa Educativo Individual")
        Dim h = texto.IndexOf("EB209h - Plano Individual de Transição")
        ' Passing texto as the message shows the whole output when the order check fails.
        Assert.True(f >= 0 AndAlso g > f AndAlso h > g, texto)
        ' Year 2023 is shown as "2023/24", and the homologation date as day/month/year.
        For Each s In {"Nome: Maria Sousa", "Ano letivo: 2023/24", "Encarregado de educação: João Sousa", "Diretor: Ana Diretora",
                       "Data de homologação: 20/11/2023", "Apoio semanal da psicóloga.", "Tarefas curtas com apoio visual.",
                       "Rui Costa - Português", "Eva Lima - Psicóloga", "Experiência em contexto laboral/estágio - Oficina Silva", "Gosta de cozinhar."}
            Assert.Contains(s, texto)
        Next
        ' The PEI marks its PIT question; the PIT's responsibles appear in the PIT only.
        Dim sim = texto.IndexOf("[X] Sim", g)
        Assert.True(sim > g AndAlso sim < h)
        ' The first occurrence of that name comes after the PIT title, so it appears in neither
        ' the RTP nor the PEI.
        Assert.True(texto.IndexOf("Eva Lima") > h)

        ' One document, by process id or by process.
        Dim conf As New EB209f.MyData(Relatorios.Alunos.EB209_RTP_PEI_PIT.Relatorio.PEI, "EB209g", 2023, "2023/24", "Ana Diretora")
        Assert.Equal(Relatorios.Alunos.EB209_RTP_PEI_PIT.Relatorio.PEI, EB209f.GetReport(conf, id).Tipo)
        Dim p = DL54_Service.GetProcessoCompletoById(id)
        ' With TemPEI cleared on the loaded process, the same configuration yields Nothing, not an
        ' empty document.
        p.TemPEI = False
        Assert.Null(EB209f.GetReport(conf, p))
    End Sub

    <Fact>
    Public Sub Documentos_NaoAprovadoPeloEE()
        Dim id = GravaProcesso(False)
        ' Unapproved with the flag True gives an empty list and Nothing for the bytes, not an
        ' empty array.
        Assert.Empty(EB209f.GetAllReports(id, True))
        Assert.Null(EB209f.GetAllReportsAsByteArray(id, True, InovarMais.Core.Shared.DownloadContentType.PDF))
        ' With the flag False approval is ignored and all three documents come out.
        Assert.Equal(3, EB209f.GetAllReports(id, False).Count)
    End Sub

End Class
