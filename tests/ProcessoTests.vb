Imports InovarDal.QuestionariosCommonObjects
Imports InovarServices.DALDTOs

''' <summary>Referrals, the full process, revisions, deletion, state queries, the audit log, identification of needs.</summary>
Public Class ProcessoTests

    Public Sub New()
        Semear()
    End Sub

    Private Shared Function Count(sql As String, ParamArray args As Object()) As Integer
        Return CInt(TestDb.Scalar("SELECT count(*) FROM " & sql, args))
    End Function

    Private Shared Function Logs(idSinalizacao As Integer) As List(Of String)
        Return DL54_ProcessoLogService.GetLogsSinalizacao(idSinalizacao).Select(Function(l) l.Descricao).ToList()
    End Function

    <Fact>
    Public Sub Sinalizar_CriaSinalizacaoProcessoELog()
        ' Existence is keyed on student and school year, and no referral exists right after
        ' seeding.
        Assert.False(DL54_Service.ExisteSinalizacao(1, 2023))
        ' Refers student 1 in 2023 as teacher 20 acting as user 2, the same pair the seed links in
        ' utilizador, and creates the referral together with its first active process.
        Dim s = DL54_Service.AddSinalizacaoEProcesso(2023, 1, 20, 2, "prof", "127.0.0.1")

        Assert.True(s.Id > 0)
        Assert.True(DL54_Service.ExisteSinalizacao(1, 2023))
        ' The same student in 2024 does not count as referred, because the check also matches the
        ' year.
        Assert.False(DL54_Service.ExisteSinalizacao(1, 2024))
        Dim idP = DL54_Service.GetIdProcessoAtivo(1, 2023)
        ' The active process points back at the referral that was just returned.
        Assert.Equal(s.Id, Sinalizacao(idP))
        ' Creating a referral adds no rows to the measures table.
        Assert.Equal(0, Count("dl54_processomedidas"))
        ' Creating the referral writes exactly one log entry.
        Assert.Equal({"Criada sinalização"}, Logs(s.Id))
    End Sub

    <Fact>
    Public Sub Sinalizacoes_DoAnoEDoProfessor()
        ' Of these referrals, student 3's is for 2024, and only students 1 to 3 have an aluno row
        ' after seeding.
        Dim p1 = NovoProcesso(1, 2023, {})
        Dim p2 = NovoProcesso(2, 2023, {})
        NovoProcesso(3, 2024, {})
        NovoProcesso(4, 2023, {})   ' no identity: left out of the lists
        NovoProcesso(5, 2023, {})
        ' Student 5 gets a name only here, so student 4 stays the only 2023 referral without a
        ' student row.
        TestDb.Exec("INSERT INTO aluno (pk_aluno, nome, numeroprocesso) VALUES (5, 'Duarte Melo', 105)")
        ' Moves the referrals of students 2 and 5 to teacher 21, so teacher 20 is the referring
        ' teacher only for student 1.
        TestDb.Exec("UPDATE dl54_sinalizacao SET idprofessor = 21 WHERE idaluno IN (2, 5)")
        ' Student 5 is in a class whose director is teacher 20.
        TestDb.Exec("INSERT INTO regular.turma (pk_turma, anolectivo, nome, fk_professordirectorturma) VALUES (70, 2023, 'A', 20);" &
                    "INSERT INTO regular.matricula (pk_matricula, fk_aluno, fk_turma, fk_situacaodamatricula) VALUES (705, 5, 70, 1);" &
                    "INSERT INTO regular.linhamatricula (fk_matricula, fk_ofertaturno, fk_situacaomatricula) VALUES (705, 1, 1);" &
                    "INSERT INTO regular.ofertaturno (pk_ofertaturno, fk_ofertacurricular) VALUES (1, 1);" &
                    "INSERT INTO regular.ofertaprofessor (fk_ofertaturno, fk_professor, activo) VALUES (1, 22, 1)")

        ' With no teacher the listing holds every named 2023 referral: students 1, 2 and 5,
        ' without 3 (2024) or 4 (no aluno row).
        Dim todas = DL54_Service.GetAlunosPropostos_V2(2023, Nothing)
        Assert.Equal({"Ana Lopes", "Bruno Dias", "Duarte Melo"}, todas.Select(Function(x) x.AlunoNome).OrderBy(Function(x) x))
        ' Teacher 20 gets student 1 as the referring teacher and student 5 as director of class
        ' 70, although 5's referral was moved to teacher 21; student 2 is left out.
        Dim doProfessor = DL54_Service.GetAlunosPropostos_V2(2023, 20)
        Assert.Equal({1, 5}, doProfessor.Select(Function(x) x.IdAluno).OrderBy(Function(x) x))
        ' The class data comes from the regular.turma row inserted above.
        Assert.Equal("A", doProfessor.Single(Function(x) x.IdAluno = 5).DadosTurma.Turma)

        ' The referral read by id carries the student's process number 102 from the seeded aluno
        ' row.
        Dim s = DL54_Service.GetSinalizacao(Sinalizacao(p2))
        Assert.Equal(2, s.IdAluno)
        Assert.Equal(102, s.NumeroProcesso)
        ' Both requested ids are returned for the year.
        Assert.Equal(2, DL54_Service.GetSinalizacoes(2023, New List(Of Integer) From {Sinalizacao(p1), Sinalizacao(p2)}).Count)
    End Sub

    <Fact>
    Public Sub ProcessoCompleto_GravaLeEAssociaRelatorio()
        Dim s = DL54_Service.AddSinalizacaoEProcesso(2023, 1, 20, 2, "prof", "127.0.0.1")
        Dim p = DL54_Service.GetProcessoCompletoAtivo(s)
        ' The fourth constructor flag is set only on measure 2, the one the validation log below
        ' lists alone.
        p.Medidas.Add(New DL54_ProcessoMedidas(0, p.Id, True, False, 1, 1, "", 1, ""))
        p.Medidas.Add(New DL54_ProcessoMedidas(0, p.Id, True, True, 2, 2, "", 1, ""))
        p.TemRTP = True
        p.TemPEI = True   ' refused by the measures: no significant adaptations
        p.ResponsaveisImplementacaoMedidas.Add(New DTOElemento(0, "Rui Costa", "Matemática", 2, ""))
        p.Estagios.Add(New DL54.DL54_Estagio With {.Local = "Oficina", .Atividades = "Montagem"})
        ' Saved as login "emaei" with user 2.
        DL54_Service.SaveProcessoCompleto(p, "emaei", "127.0.0.1", 2)

        Dim r = DL54_Service.GetProcessoCompletoById(p.Id)
        Assert.True(r.TemRTP)
        ' TemPEI comes back false although it was set before saving.
        Assert.False(r.TemPEI)
        ' The descriptions are filled in from the seeded dl54_medida rows 1 and 2.
        Assert.Equal({"Diferenciação pedagógica", "Apoio psicopedagógico"}, r.Medidas.OrderBy(Function(x) x.IdMedida).Select(Function(x) x.Descricao))
        ' Measure 2 belongs to category 2, and with it validated the selective flag is set.
        Assert.True(r.EstadoMedidas.MedidasSeletivas)
        Assert.True(r.TemMedidasValidadas AndAlso r.TemRelatoriosAssociados)
        Assert.Equal("Rui Costa", r.ResponsaveisImplementacaoMedidas.Single.NomeElemento)
        ' Only implementation responsibles were added, so the other responsible list stays empty.
        Assert.Empty(r.ResponsaveisPIT)
        Assert.Equal("Oficina", r.Estagios.Single.Local)
        ' One save writes separate log lines for the referral's measures and the validated ones;
        ' the referral line joins the descriptions with ';'.
        Assert.Contains("Alterada sinalização: adicionadas medidas (Diferenciação pedagógica;Apoio psicopedagógico)", Logs(s.Id))
        Assert.Contains("Alterada validação: adicionadas medidas (Apoio psicopedagógico)", Logs(s.Id))

        ' Saved again without the universal measure (its row goes) and with the RTP: the measure's answer becomes
        ' its justification, the class reduction answer sets RTP_ReduzTurma; responsibles are rebuilt, not added.
        r.Medidas.RemoveAll(Function(x) x.IdMedida = 1)
        ' With measure 1 removed, a single row remains, and its row id keys the RTP question about
        ' that measure.
        Dim idLinha = r.Medidas.Single.Id
        ' A new RTP questionnaire for this process and 2023 replaces whatever the read returned.
        r.RTP = New DL54_QuestionarioRespostas(DL54_TipoQuestionario.RTP, p.Id, 1, 2023, "RTP")
        r.RTP.Respostas(DefaultQuestionarioRTP.GetIDPerguntaMedida(idLinha)) = {New QResposta With {.ValorText = "Apoio na leitura"}}.ToList
        r.RTP.Respostas(DefaultQuestionarioRTP.SeccaoReducaoTurma.IDperguntaSimNao) = {New QResposta With {.ValorText = "Sim"}}.ToList
        DL54_Service.SaveProcessoCompleto(r, "emaei", "127.0.0.1", 2)
        Dim r2 = DL54_Service.GetProcessoCompletoById(p.Id)
        Assert.Equal("Apoio na leitura", r2.Medidas.Single(Function(x) x.IdMedida = 2).Fundamentacao)
        ' After the save only the class reduction answer is kept among the RTP answers; the
        ' measure answer moved into Fundamentacao.
        Assert.Equal({DefaultQuestionarioRTP.SeccaoReducaoTurma.IDperguntaSimNao}, r2.RTP.Respostas.Keys)
        ' The "Sim" answer is stored as true in the process column.
        Assert.True(CBool(TestDb.Scalar("SELECT rtp_reduzturma FROM dl54_processo WHERE id = @p", "p", p.Id)))
        ' A single responsible row after the second save shows the list was rewritten rather than
        ' appended.
        Assert.Equal(1, Count("dl54_responsavel"))
        Assert.Contains("Alterada sinalização: removidas medidas (Diferenciação pedagógica)", Logs(s.Id))
        Assert.Contains("Alterado RTP: Apoio psicopedagógico", Logs(s.Id))
        ' A question with two answers, saved again unchanged, logs nothing more.
        r2.RTP.Respostas("RTP.AdaptacoesAvaliacao.Adaptacoes") = {New QResposta With {.ValorText = "Tempo extra"}, New QResposta With {.ValorText = "Enunciados adaptados"}}.ToList
        ' This save stores the two-answer question, so the next save starts from data already in
        ' the database.
        DL54_Service.SaveProcessoCompleto(r2, "emaei", "127.0.0.1", 2)
        Dim nLogs = Logs(s.Id).Count
        ' Reloading and saving unchanged must produce no new log entries, so the two answers must
        ' compare equal after the round trip.
        DL54_Service.SaveProcessoCompleto(DL54_Service.GetProcessoCompletoById(p.Id), "emaei", "127.0.0.1", 2)
        Assert.Equal(nLogs, Logs(s.Id).Count)

        DL54_Service.UpdateFundamentacoesProcesso(p.Id, "Dificuldades na leitura", "Tutoria", "Insuficientes", "emaei", "127.0.0.1")
        ' Associating the PEI sets TemPEI, which the save above refused to set.
        DL54_Service.AssociarReport(p.Id, DL54_TipoQuestionario.PEI, "emaei", "127.0.0.1")
        ' Read with the referral passed along this time.
        r = DL54_Service.GetProcessoCompletoById(p.Id, s)
        Assert.Equal("Dificuldades na leitura", r.Fundamentacao)
        Assert.Equal("Insuficientes", r.IneficienciaMedidas)
        Assert.True(r.TemPEI)
        Assert.Contains("Associado PEI", Logs(s.Id))
    End Sub

    <Fact>
    Public Sub Revisoes_CriaListaEElimina()
        ' Measure 2 is decided and measure 1 only proposed.
        Dim p1 = NovoProcesso(1, 2023, {2}, {1})
        Dim idS = Sinalizacao(p1)
        ' A successful revision returns true and creates a new active process for the same
        ' referral.
        Assert.True(DL54_Service.AddRevisao(idS, "emaei", "127.0.0.1"))

        Dim lista = DL54_Service.GetListaRevisoesDaSinalizacao(idS)
        ' The list has the newest entry first: the revision, then the initial process.
        Assert.Equal(2, lista.Count)
        Assert.StartsWith("Revisão de ", lista(0).Descricao)
        Assert.StartsWith("Inicial - ", lista(1).Descricao)
        Dim p2 = DL54_Service.GetIdProcessoAtivo(1, 2023)
        Assert.NotEqual(p1, p2)
        ' The revision copies both measure rows of the first process.
        Assert.Equal(2, Count("dl54_processomedidas WHERE idprocesso = @p", "p", p2))
        ' Even with the flag that lets validated measures through, a referral with revisions
        ' cannot be deleted.
        Assert.Equal("Este processo já tem revisões.", DL54_Service.CanDeleteSinalizacao(idS, True).Message)

        ' Deleting the revision makes the first process active again and removes the revision's
        ' measure rows.
        DL54_Service.DeleteRevisao(idS, p2, "emaei", "127.0.0.1")
        Assert.Equal(p1, DL54_Service.GetIdProcessoAtivo(1, 2023))
        Assert.Equal(0, Count("dl54_processomedidas WHERE idprocesso = @p", "p", p2))
        Assert.Contains(Logs(idS), Function(x) x.StartsWith("Eliminada revisão de "))

        ' The last process goes with its referral.
        DL54_Service.DeleteRevisao(idS, p1, "emaei", "127.0.0.1")
        ' Deleting the last process also removes the referral.
        Assert.False(DL54_Service.ExisteSinalizacao(1, 2023))
        Assert.Contains("Eliminada sinalização", Logs(idS))
        ' A revision of a referral that no longer exists returns false.
        Assert.False(DL54_Service.AddRevisao(idS, "emaei", "127.0.0.1"))
    End Sub

    <Fact>
    Public Sub Revisao_FalhaNaGravacao_NadaEscreve()
        Dim p1 = NovoProcesso(1, 2023, {2})
        ' Gives the first process an internship, so the revision has one to copy.
        TestDb.Exec("INSERT INTO dl54_estagio (idprocesso, local) VALUES (@p, 'Oficina')", "p", p1)
        TestDb.Exec("ALTER TABLE dl54_estagio ADD CHECK (idprocesso = " & p1 & ")")   ' the copy's internship is refused

        ' The copy fails on the internship after the process and measures would be written, so a
        ' false result must come with nothing kept.
        Assert.False(DL54_Service.AddRevisao(Sinalizacao(p1), "emaei", "127.0.0.1"))
        ' Still a single process and a single measure row: no part of the failed copy remains.
        Assert.Equal(1, Count("dl54_processo"))
        Assert.Equal(1, Count("dl54_processomedidas"))
        Assert.Equal(p1, DL54_Service.GetIdProcessoAtivo(1, 2023))
    End Sub

    <Fact>
    Public Sub PodeEliminar_RegrasPorOrdem()
        ' Every blocking flag is set, yet the homologation message comes back, so homologation is
        ' checked first.
        Dim homologado As New DL54_ProcessoCompleto With {.Homologacao = Today, .RTPAprovadoPorEE = True, .TemMedidasValidadas = True}
        Assert.Equal("O processo já está homologado.", DL54_Service.CanDeleteRevisao(homologado, True).Message)
        ' Even a False answer from the guardian counts as an opinion already given.
        Assert.Equal("O encarregado de educação já deu o seu parecer.", DL54_Service.CanDeleteRevisao(New DL54_ProcessoCompleto With {.RTPAprovadoPorEE = False}, True).Message)
        Assert.Equal("Já foi associado um ou mais relatórios ao processo.", DL54_Service.CanDeleteRevisao(New DL54_ProcessoCompleto With {.TemRelatoriosAssociados = True}, True).Message)
        Dim validadas As New DL54_ProcessoCompleto With {.TemMedidasValidadas = True}
        Assert.Equal("Já existem medidas validadas.", DL54_Service.CanDeleteRevisao(validadas, False).Message)
        ' With true as the second argument, validated measures no longer block the deletion.
        Assert.True(DL54_Service.CanDeleteRevisao(validadas, True).IsValid)

        ' The decided measure 2 counts as a validated measure for the referral.
        Dim idS = Sinalizacao(NovoProcesso(1, 2023, {2}))
        Assert.Equal("Já existem medidas validadas.", DL54_Service.CanDeleteSinalizacao(idS, False).Message)
        Assert.True(DL54_Service.CanDeleteSinalizacao(idS, True).IsValid)
        ' Any sub-measure row of student 1 in 2023 blocks the deletion, even when validated
        ' measures are allowed.
        TestDb.Exec("INSERT INTO dl54_acomodacaoaluno (idaluno, anoletivo, idturma, aplicacaoorigem, idmatricula, iddisciplina, idgrupo, idtipodisciplina, idacomodacao) VALUES (1, 2023, 1, 2, 1, 1, 0, 0, 1)")
        Assert.Equal("Já existem sub-medidas associadas.", DL54_Service.CanDeleteSinalizacao(idS, True).Message)
    End Sub

    <Fact>
    Public Sub EliminarSinalizacao_ApagaProcessosEFilhosMantemLogs()
        Dim p1 = NovoProcesso(1, 2023, {2})
        Dim idS = Sinalizacao(p1)
        ' The referral now has two processes: the initial one and the revision.
        DL54_Service.AddRevisao(idS, "emaei", "127.0.0.1")
        ' Adds a responsible and an internship to each of the referral's processes; the other
        ' student's process is created afterwards and gets none.
        TestDb.Exec("INSERT INTO dl54_responsavel (idtipo, idprocesso, nome) SELECT 1, id, 'Rui' FROM dl54_processo")
        TestDb.Exec("INSERT INTO dl54_estagio (idprocesso, local) SELECT id, 'Oficina' FROM dl54_processo")
        Dim outro = NovoProcesso(2, 2023, {1})

        ' An empty list must delete nothing.
        DL54_Service.DeleteProcessos(New List(Of Integer))
        DL54_Service.DeleteSinalizacao(idS, "emaei", "127.0.0.1")

        ' Only the other student's process is left, with its one measure row.
        Assert.Equal(1, Count("dl54_processo"))
        Assert.Equal(1, Count("dl54_processomedidas"))
        ' All responsibles and internships of the deleted processes are gone.
        Assert.Equal(0, Count("dl54_responsavel WHERE idprocesso <> @p", "p", outro))
        Assert.Equal(0, Count("dl54_estagio WHERE idprocesso <> @p", "p", outro))
        Assert.Equal(0, Count("dl54_sinalizacao WHERE id = @s", "s", idS))
        ' The log outlives the referral; NovoProcesso writes no log, so the two entries come from
        ' the revision and the deletion.
        Assert.Equal(2, Logs(idS).Count)
        Assert.Contains("Eliminada sinalização", Logs(idS))
    End Sub

    <Fact>
    Public Sub EstadoDoProcesso_Consultas()
        ' Student 1 has measure 3 (category 3) decided and measure 2 (category 2) only proposed;
        ' student 2 has measure 1 decided.
        Dim p1 = NovoProcesso(1, 2023, {3}, {2})
        Dim p2 = NovoProcesso(2, 2023, {1})

        Assert.Equal(p1, DL54_Service.GetIdProcessoAtivo(1, 2023))
        Assert.Equal(0, DL54_Service.GetIdProcessoAtivo(1, 2024))
        ' The decided state sees only measure 3, so the additional flag is set and the selective
        ' one is not.
        Dim decididas = DL54_Service.GetEstadoMedidasDecididas(p1)
        Assert.True(decididas.MedidasAdicionais)
        Assert.False(decididas.MedidasSeletivas)
        ' With true as the second argument the proposed measure 2 also counts, which sets the
        ' selective flag.
        Dim comPropostas = DL54_Service.GetEstadoProcessoMedidas(p1, True, Nothing)
        Assert.True(comPropostas.MedidasSeletivas AndAlso comPropostas.MedidasAdicionais)
        ' Process id 0 has no measure rows, so no measures are reported.
        Assert.False(DL54_Service.GetEstadoProcessoMedidas(0, True, True).TemMedidas)
        Assert.True(DL54_Service.TemMedidasAdicionaisDecididas(p1))
        Assert.False(DL54_Service.TemMedidasAdicionaisDecididas(p2))
        ' Student 2 has decided measure 1 in 2023; student 3 has no process at all.
        Assert.True(DL54_Service.CheckAlunoTemMedidasDecididas(2023, 2))
        Assert.False(DL54_Service.CheckAlunoTemMedidasDecididas(2023, 3))

        Dim medidas = DL54_Service.GetMedidasAlunosDecididas(2023, New List(Of Integer) From {1, 2})
        ' One decided measure per student, ordered by student: 3 for student 1 and 1 for student
        ' 2.
        Assert.Equal({3, 1}, medidas.OrderBy(Function(x) x.IdAluno).Select(Function(x) x.IdMedida))
        Assert.NotEmpty(medidas.First.CategoriaPlural)
        ' Internal code 12 is measure 3, which is decided; code 8 is measure 2, which is only
        ' proposed.
        Assert.True(DL54_Service.TemMedidasByCodsInternos(1, 2023, New List(Of Integer) From {12}, True, Nothing))
        Assert.False(DL54_Service.TemMedidasByCodsInternos(1, 2023, New List(Of Integer) From {8}, True, Nothing))
        Assert.True(DL54_Service.EstadoParaDiplomasCertificados(1, 2023))
        Assert.False(DL54_Service.EstadoParaDiplomasCertificados(2, 2023))
        ' Student 3 has no referral, and the result is Nothing rather than false.
        Assert.Null(DL54_Service.EstadoParaDiplomasCertificados(3, 2023))

        ' Sub-measures count when their measure is decided in the active process (3), not when only proposed (2).
        TestDb.Exec("INSERT INTO dl54_acomodacao (id, idcategoria, descricao, ativa, anoletivo, idmedida) VALUES (1, 1, 'Tempo extra', true, 2023, 3), (2, 2, 'Tutor', true, 2023, 2)")
        TestDb.Exec("INSERT INTO dl54_acomodacaoaluno (idaluno, anoletivo, idturma, aplicacaoorigem, idmatricula, iddisciplina, idgrupo, idtipodisciplina, idacomodacao) VALUES (1, 2023, 7, 2, 70, 5, 0, 0, 1), (1, 2023, 7, 2, 70, 5, 0, 0, 2)")
        ' Only sub-measure 1 is listed, because its measure 3 is decided in the active process.
        Assert.Equal({1}, DL54_Service.GetSubMedidasValidadas(1, 2023, Nothing, Nothing).Select(Function(x) x.IdAcomodacao))
        Using db = InovarDal.IdentDataConnection.DBFactory.OpenDbConnection()
            ' Class 7 matches the sub-measure rows inserted above; class 8 has none.
            Assert.True(DL54_Service.GetTemSubMedidasValidadas(db, 1, 2023, 7, 2))
            Assert.False(DL54_Service.GetTemSubMedidasValidadas(db, 1, 2023, 8, 2))
        End Using
        ' Someone born on 1 October 2010 is expected to be 12 for school year 2023 with these
        ' arguments.
        Assert.Equal(12, DL54_Service.GetIdadeAluno(InovarMais.Core.Shared.AppItem.INTERNET, New Date(2010, 10, 1), 2023, 0))
    End Sub

    <Fact>
    Public Sub LogDoProcesso_PorAlunoSinalizacaoEProcesso()
        Dim s1 = DL54_Service.AddSinalizacaoEProcesso(2023, 1, 20, 2, "prof", "127.0.0.1")
        DL54_Service.AddSinalizacaoEProcesso(2023, 2, 20, 2, "prof", "127.0.0.1")
        ' The active process of student 1, the one whose log is checked below.
        Dim idP = DL54_Service.GetIdProcessoAtivo(1, 2023)
        DL54_Service.AssociarReport(idP, DL54_TipoQuestionario.RTP, "emaei", "127.0.0.1")

        Dim alunos = DL54_ProcessoLogService.GetAlunosComLogs(2023)
        ' Each label is the process number and the name joined by " - ".
        Assert.Equal({"101 - Ana Lopes", "102 - Bruno Dias"}, alunos.Select(Function(x) x.ProcessoMaisNome).OrderBy(Function(x) x))
        Assert.Empty(DL54_ProcessoLogService.GetAlunosComLogs(2024))
        ' A student's log lists the entries in the order they were written.
        Assert.Equal({"Criada sinalização", "Associado RTP"}, DL54_ProcessoLogService.GetLogsAluno(2023, 1).Select(Function(x) x.Descricao))
        ' Skip(1) drops the process's first entry and leaves only the association.
        Assert.Equal({"Associado RTP"}, DL54_ProcessoLogService.GetLogsProcesso(idP).Skip(1).Select(Function(x) x.Descricao))
        ' The association is also in the referral's log, which now has two entries.
        Assert.Equal(2, Logs(s1.Id).Count)
    End Sub

    <Fact>
    Public Sub IdentificacaoNecessidades_DadosPorProcesso()
        Dim p1 = NovoProcesso(1, 2023, {3}, {2})
        Dim p2 = NovoProcesso(2, 2023, {1})
        ' Sets a justification only on student 1's process, so it can be told apart in the report.
        TestDb.Exec("UPDATE dl54_processo SET fundamentacao = 'Dislexia' WHERE id = @p", "p", p1)

        ' Results follow the order of the requested ids, and the unknown id 999 is dropped.
        Dim dados = DL54_Service.GetDadosReportIdentificacaoNecessidades(New List(Of Integer) From {p2, p1, 999}, False, True)
        Assert.Equal({p2, p1}, dados.Select(Function(x) x.IdProcesso))
        Dim d1 = dados(1)
        ' The referrer's name comes from the user 2 row seeded for every referral.
        Assert.Equal("Rui Costa", d1.NomeSinalizador)
        Assert.Equal("Dislexia", d1.Fundamentacao)
        ' The date is the fixed one NovoProcesso writes.
        Assert.Equal(New Date(2023, 10, 2), d1.DataSinalizacao)
        ' With these flags the report lists only the decided measure 3.
        Assert.Equal({3}, d1.Medidas.Select(Function(x) x.IdMedida))
        ' With both flags false the proposed measure 2 is listed as well.
        Assert.Equal({2, 3}, DL54_Service.GetDadosReportIdentificacaoNecessidades(p1, False, False).Medidas.Select(Function(x) x.IdMedida))
        ' The single-id overload returns Nothing for an unknown process.
        Assert.Null(DL54_Service.GetDadosReportIdentificacaoNecessidades(999, False, False))

        ' With the subjects: those where the student has sub-measures of the measure.
        TestDb.Exec("INSERT INTO dl54_acomodacao (id, idcategoria, descricao, ativa, anoletivo, idmedida) VALUES (1, 1, 'Tempo extra', true, 2023, 3);" &
                    "INSERT INTO dl54_acomodacaoaluno (idaluno, anoletivo, idturma, aplicacaoorigem, idmatricula, iddisciplina, idgrupo, idtipodisciplina, idacomodacao) VALUES (1, 2023, 7, 2, 70, 5, 0, 0, 1);" &
                    "INSERT INTO regular.disciplina (pk_disciplina, nomeextenso) VALUES (5, 'Português')")
        ' The subject comes from student 1's sub-measure row of measure 3 joined to the Português
        ' subject inserted above.
        Assert.Equal({"Português"}, DL54_Service.GetDadosReportIdentificacaoNecessidades(p1, True, True).Medidas.Single.Disciplinas)
    End Sub

End Class

''' <summary>The rows the process and import tests start from.</summary>
Public Module ProcessoDados

    ''' <summary>Empty database with the measures of 2023 and 2024, three students and the signalling user.</summary>
    Public Sub Semear()
        ' Empties the database so that every test starts from the same rows.
        TestDb.Reset()
        ' Measures of 2023 (ids 1-5) and 2024 (11-14), matched across years by internal code; 5 has no counterpart.
        TestDb.Exec("INSERT INTO dl54_medida (id, idcategoria, descricao, oficial, ativa, ordem, codigointerno, anoletivo) VALUES " &
                    "(1, 1, 'Diferenciação pedagógica', true, true, 1, 1, 2023), (2, 2, 'Apoio psicopedagógico', true, true, 1, 8, 2023), " &
                    "(3, 3, 'Adaptações curriculares significativas', true, true, 2, 12, 2023), (4, 3, 'Plano individual de transição', true, true, 3, 13, 2023), " &
                    "(5, 3, 'Tutoria própria', false, true, 4, 0, 2023), (11, 1, 'Diferenciação pedagógica', true, true, 1, 1, 2024), " &
                    "(12, 2, 'Apoio psicopedagógico', true, true, 1, 8, 2024), (13, 3, 'Adaptações curriculares significativas', true, true, 2, 12, 2024), " &
                    "(14, 3, 'Plano individual de transição', true, false, 3, 13, 2024)")
        ' Only students 1 to 3 exist, so other student ids used in tests have no name unless a
        ' test inserts one.
        TestDb.Exec("INSERT INTO aluno (pk_aluno, nome, numeroprocesso) VALUES (1, 'Ana Lopes', 101), (2, 'Bruno Dias', 102), (3, 'Carla Reis', 103)")
        ' User 2 is linked to teacher 20, the pair every seeded referral uses.
        TestDb.Exec("INSERT INTO utilizador (id, username, nome, idprofessor) VALUES (2, 'rui', 'Rui Costa', 20)")
    End Sub

    ''' <summary>A referral of teacher 20 / user 2 with its active process, its decided and proposed measures; returns the process id.</summary>
    Public Function NovoProcesso(idAluno As Integer, ano As Integer, decididas As Integer(), Optional propostas As Integer() = Nothing) As Integer
        ' The referral has a fixed date of 2 October 2023 whatever year is passed, and RETURNING
        ' gives its new id in the same statement.
        Dim idS = CInt(TestDb.Scalar("INSERT INTO dl54_sinalizacao (idaluno, anoletivo, data, idprofessor, idutilizador) VALUES (@a, @y, '2023-10-02', 20, 2) RETURNING id", "a", idAluno, "y", ano))
        ' Creates the process as the active one, so the active-process lookups find it.
        Dim idP = CInt(TestDb.Scalar("INSERT INTO dl54_processo (idsinalizacao, idaluno, anoletivo, ativo, createdon) VALUES (@s, @a, @y, true, now()) RETURNING id", "s", idS, "a", idAluno, "y", ano))
        For Each m In decididas
            ' Decided measures are also marked as proposed.
            TestDb.Exec("INSERT INTO dl54_processomedidas (idprocesso, idmedida, proposta, decidida) VALUES (@p, @m, true, true)", "p", idP, "m", m)
        Next
        ' If() turns a missing proposals argument into an empty array, so the loop simply does not
        ' run.
        For Each m In If(propostas, {})
            TestDb.Exec("INSERT INTO dl54_processomedidas (idprocesso, idmedida, proposta, decidida) VALUES (@p, @m, true, false)", "p", idP, "m", m)
        Next
        Return idP
    End Function

    Public Function Sinalizacao(idProcesso As Integer) As Integer
        ' Gets a process's referral id, which the log and deletion calls need.
        Return CInt(TestDb.Scalar("SELECT idsinalizacao FROM dl54_processo WHERE id = @p", "p", idProcesso))
    End Function

End Module
