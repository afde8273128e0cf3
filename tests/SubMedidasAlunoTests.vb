''' <summary>A student's sub-measures per subject, their marking log and the teacher's justification.</summary>
Public Class SubMedidasAlunoTests

    ''' <summary>
    ''' The client address passed to every save.
    ''' </summary>
    Private Const IP As String = "127.0.0.1"

    Public Sub New()
        ' Resets the database in the constructor, so each test starts from these rows only.
        TestDb.Reset()
        ' 2023: measure 1 (universal) with sub-measures 1, 2 and the inactive 4; measure 2 (selective) with sub-measure 3.
        TestDb.Exec("INSERT INTO dl54_medida (id, idcategoria, descricao, oficial, ativa, ordem, codigointerno, anoletivo) VALUES " &
                    "(1, 1, 'Acomodações curriculares', true, true, 1, 2, 2023), (2, 2, 'Apoio psicopedagógico', true, true, 1, 8, 2023)")
        TestDb.Exec("INSERT INTO dl54_acomodacaocategoria (id, descricao, ativa, ordem, anoletivo, idmedida) VALUES " &
                    "(1, 'Avaliação', true, 1, 2023, 1), (2, 'Apoio', true, 1, 2023, 2)")
        ' Sub-measure 4 is inactive; all four are available to teachers.
        TestDb.Exec("INSERT INTO dl54_acomodacao (id, idcategoria, descricao, ativa, ordem, anoletivo, idmedida, disponiveldocentes) VALUES " &
                    "(1, 1, 'Tempo extra', true, 1, 2023, 1, true), (2, 1, 'Enunciados adaptados', true, 2, 2023, 1, true), " &
                    "(3, 2, 'Tutoria', true, 1, 2023, 2, true), (4, 1, 'Leitura em voz alta', false, 3, 2023, 1, true)")
        TestDb.Exec("INSERT INTO aluno (pk_aluno, nome, numeroprocesso) VALUES (1, 'Ana Lopes', 101), (2, 'Bruno Dias', 102)")
        TestDb.Exec("INSERT INTO utilizador (id, username, nome, idprofessor) VALUES (2, 'rui', 'Rui Costa', 20)")
        ' The teacher names that the subject listings report for teachers 20 and 21.
        TestDb.Exec("INSERT INTO regular.professor (pk_professor, nome) VALUES (20, 'Rui Costa'), (21, 'Sara Lima')")
        ' The short names are what the log listing and the justification listing return.
        TestDb.Exec("INSERT INTO regular.disciplina (pk_disciplina, nomeextenso, sigla) VALUES (10, 'Matemática', 'MAT'), (11, 'Português', 'PORT')")
    End Sub

    ''' <summary>Student 1 (or another), 2023, class 5, enrolment 50 of application 2, in a subject of type 1.</summary>
    Private Shared Function Dados(idDisciplina As Integer, Optional idAluno As Integer = 1, Optional idMatricula As Integer = 50) As DadosAlunoDisciplina
        ' A new object is built each time, so calls with the same arguments give equal keys for
        ' the same student and subject.
        Return New DadosAlunoDisciplina(idAluno, 2023, 5, 2, idMatricula, idDisciplina, 0, 1, "")
    End Function

    ''' <summary>The subject's form as the teacher gets it, keeping the given sub-measures, ticked by teacher 20.</summary>
    Private Shared Function Marcar(d As DadosAlunoDisciplina, ParamArray ids As Integer()) As List(Of DL54_AlunoAcomodacoes)
        ' Takes the teacher's form (true), keeps only the requested sub-measures and stamps each
        ' with teacher 20 and the current time.
        Dim l = DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplina(d, True).Where(Function(x) ids.Contains(x.Acomodacao.Id)).ToList()
        For Each a In l
            a.IdProfessor = 20
            a.Data = Now
        Next
        Return l
    End Function

    ''' <summary>The sub-measures the student has in the subject, all unticked.</summary>
    Private Shared Function Desmarcar(d As DadosAlunoDisciplina) As List(Of DL54_AlunoAcomodacoes)
        ' Reads only the rows the student already has (false) and flags each one for deletion.
        Dim l = DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplina(d, False)
        l.ForEach(Sub(a) a.Deleted = True)
        Return l
    End Function

    Private Shared Function Gravar(d As DadosAlunoDisciplina, l As List(Of DL54_AlunoAcomodacoes)) As DL54_ResultadoGravacaoAcomodacoes
        ' Saves as teacher 20 and user 2; the first text becomes the process justification, as the
        ' first test checks.
        Return DL54_AcomodacoesAlunoService.SaveAcomodacoesAlunoAndCheckEstadoProcesso(20, 2, d, l, "Dificuldades na escrita", "Mais tempo", "prof", IP, 2)
    End Function

    ''' <summary>One sub-measure ticked (or unticked) by teacher 21 in a subject, as the EMAEI's form sends it.</summary>
    Private Shared Function SubMedida(d As DadosAlunoDisciplina, idAcomodacao As Integer, Optional id As Integer = 0, Optional apagar As Boolean = False) As DL54_SubMedidasAlunoDisciplina
        ' The entry has id 0 for a new row, or an existing row id with apagar set to remove it;
        ' teacher 21 marks the change.
        Dim a = DL54_AcomodacoesService.LoadByIds({idAcomodacao}).Single()
        Return New DL54_SubMedidasAlunoDisciplina(a, New List(Of DL54_Sub_MedidaAlunoDisciplina) From {
            New DL54_Sub_MedidaAlunoDisciplina(id, idAcomodacao, 21, Now, d, apagar, Nothing, Nothing)})
    End Function

    Private Shared Sub GravarEMAEI(ParamArray s As DL54_SubMedidasAlunoDisciplina())
        DL54_AcomodacoesAlunoService.SaveAcomodacoesAlunoAndAtualizaMedidasEMAEI(s.ToList(), "emaei", IP, 2)
    End Sub

    Private Shared Function Count(sql As String) As Integer
        Return CInt(TestDb.Scalar("SELECT count(*) FROM " & sql))
    End Function

    Private Shared Function MedidasProcesso(Optional where As String = "true") As String
        ' Returns the measure ids of the matching process rows as one comma-separated, ordered
        ' string, so a whole set is compared at once.
        Return CStr(TestDb.Scalar("SELECT string_agg(idmedida::text, ',' ORDER BY idmedida) FROM dl54_processomedidas WHERE " & where))
    End Function

    <Fact>
    Public Sub Professor_CriaEAtualizaProcesso()
        ' Student 1 has no referral yet, so the first save creates a referral and a process.
        Dim r = Gravar(Dados(10), Marcar(Dados(10), 1, 2))
        Assert.Equal(DL54_TipoResultadoGravacaoAcomodacoes.GravouCriouProcesso, r.TipoResultado)
        Assert.Equal(r.IdSinalizacao, CInt(TestDb.Scalar("SELECT idsinalizacao FROM dl54_processo WHERE ativo")))
        Assert.Equal("Dificuldades na escrita", TestDb.Scalar("SELECT fundamentacao FROM dl54_processo"))
        ' Measure 1 becomes a proposed measure, not a decided one.
        Assert.Equal("1", MedidasProcesso("proposta AND NOT decidida"))
        Dim lidas = DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplina(Dados(10), False)
        Assert.Equal({1, 2}, lidas.Select(Function(x) x.Acomodacao.Id).OrderBy(Function(x) x))
        ' Rows read back have real ids and keep the teacher who ticked them.
        Assert.All(lidas, Sub(x) Assert.True(x.Id > 0 AndAlso x.IdProfessor = 20))

        ' Another subject, a selective sub-measure: the same process gets its measure.
        r = Gravar(Dados(11), Marcar(Dados(11), 3))
        ' The existing process is reused, so the result is Gravou and not a new process.
        Assert.Equal(DL54_TipoResultadoGravacaoAcomodacoes.Gravou, r.TipoResultado)
        Assert.Equal(1, Count("dl54_processo"))
        Assert.Equal("1,2", MedidasProcesso())

        ' All unticked: the process keeps its measures, so the referral stays.
        Gravar(Dados(10), Desmarcar(Dados(10)))
        ' The process still has measures 1 and 2, so removing every row keeps the referral.
        r = Gravar(Dados(11), Desmarcar(Dados(11)))
        Assert.Equal(DL54_TipoResultadoGravacaoAcomodacoes.Gravou, r.TipoResultado)
        Assert.Equal(0, Count("dl54_acomodacaoaluno"))
        Assert.True(DL54_Service.ExisteSinalizacao(1, 2023))
    End Sub

    <Fact>
    Public Sub Professor_DesmarcarTudo_RemoveSinalizacaoSemMedidas()
        ' The EMAEI's save never creates a referral.
        GravarEMAEI(SubMedida(Dados(10), 1))
        ' The row is written although no referral exists.
        Assert.Equal(1, Count("dl54_acomodacaoaluno"))
        Assert.False(DL54_Service.ExisteSinalizacao(1, 2023))
        ' Creates a referral whose process has no measures.
        Dim s = DL54_Service.AddSinalizacaoEProcesso(2023, 1, 20, 2, "prof", IP)

        Dim r = Gravar(Dados(10), Desmarcar(Dados(10)))
        ' With no rows left and a process without measures, the referral and process are deleted
        ' and the referral's id is returned.
        Assert.Equal(DL54_TipoResultadoGravacaoAcomodacoes.GravouEliminouProcesso, r.TipoResultado)
        Assert.Equal(s.Id, r.IdSinalizacao)
        Assert.False(DL54_Service.ExisteSinalizacao(1, 2023))
        Assert.Equal(0, Count("dl54_processo") + Count("dl54_acomodacaoaluno"))
    End Sub

    <Fact>
    Public Sub EMAEI_DecideAsMedidasDoProcesso()
        Gravar(Dados(10), Marcar(Dados(10), 1))
        ' A first group without entries: the student comes from the next one.
        Dim vazio = New DL54_SubMedidasAlunoDisciplina(DL54_AcomodacoesService.LoadByIds({3}).Single(), New List(Of DL54_Sub_MedidaAlunoDisciplina))
        ' Measures 1 and 2 end up decided in the process the teacher created, and no second
        ' process is made.
        GravarEMAEI(vazio, SubMedida(Dados(11), 3), SubMedida(Dados(10), 2))

        Assert.Equal(1, Count("dl54_processo"))
        Assert.Equal("1,2", MedidasProcesso("decidida"))
        Assert.Equal(3, Count("dl54_acomodacaoaluno"))
        ' The EMAEI's row keeps teacher 21 from the entry.
        Assert.Equal(21, CInt(TestDb.Scalar("SELECT idprofessor FROM dl54_acomodacaoaluno WHERE idacomodacao = 3")))

        ' Unticking through the EMAEI removes the row but leaves the process measures.
        Dim id = CInt(TestDb.Scalar("SELECT id FROM dl54_acomodacaoaluno WHERE idacomodacao = 3"))
        ' The existing row id together with the delete flag removes exactly that row.
        GravarEMAEI(SubMedida(Dados(11), 3, id, True))
        Assert.Equal(2, Count("dl54_acomodacaoaluno"))
        Assert.Equal("1,2", MedidasProcesso())
    End Sub

    <Fact>
    Public Sub GravarVazio_DaNenhumENadaGrava()
        ' An empty list writes nothing and returns Nenhum.
        Assert.Equal(DL54_TipoResultadoGravacaoAcomodacoes.Nenhum, Gravar(Dados(10), New List(Of DL54_AlunoAcomodacoes)).TipoResultado)
        ' A first group without entries refuses the whole input, whatever the others hold.
        Dim vazio = New DL54_SubMedidasAlunoDisciplina(DL54_AcomodacoesService.LoadByIds({1}).Single(), New List(Of DL54_Sub_MedidaAlunoDisciplina))
        ' This overload takes groups of sub-measures instead of one subject and one list.
        Dim r = DL54_AcomodacoesAlunoService.SaveAcomodacoesAlunoAndCheckEstadoProcesso(20, 2, {vazio, SubMedida(Dados(10), 3)}, "", "", "prof", IP, 2)
        Assert.Equal(DL54_TipoResultadoGravacaoAcomodacoes.Nenhum, r.TipoResultado)
        ' No sub-measure rows, log rows or referral were written.
        Assert.Equal(0, Count("dl54_acomodacaoaluno") + Count("dl54_acomodacaoalunolog") + Count("dl54_sinalizacao"))
    End Sub

    <Fact>
    Public Sub Listagens_DoAluno()
        Gravar(Dados(10), Marcar(Dados(10), 1, 2))
        ' The second entry is for another enrolment, 49, in Português.
        GravarEMAEI(SubMedida(Dados(11), 3), SubMedida(Dados(11, idMatricula:=49), 1))

        ' Subjects of enrolment 50 in application 2 only, so enrolment 49's row is left out.
        Dim discs = DL54_AcomodacoesAlunoService.GetDisciplinasAlunoComAcomodacoes(50, 2).OrderBy(Function(x) x.DadosAlunoEDisciplina.Disciplina.Id).ToList()
        Assert.Equal({"Matemática", "Português"}, discs.Select(Function(x) x.DadosAlunoEDisciplina.NomeDisciplina))
        ' Each subject reports the teacher who ticked its rows: 20 for Matemática, 21 for
        ' Português.
        Assert.Equal({"Rui Costa", "Sara Lima"}, discs.Select(Function(x) x.Professor))
        ' Two rows in Matemática and one in Português for enrolment 50.
        Assert.Equal({2, 1}, discs.Select(Function(x) x.TotalAcomodacoes))
        ' Matemática's sub-measures belong to measure 1 and Português's to measure 2.
        Assert.Equal({1}, discs(0).IdsMedidas)
        Assert.Equal({2}, discs(1).IdsMedidas)
        ' The year's listing covers every enrolment: enrolment 49's Portuguese joins the other's.
        Dim ano = DL54_AcomodacoesAlunoService.GetDisciplinasAlunoComAcomodacoesAnoLetivo(2023, 1)
        Assert.Equal(2, ano.Count)
        Assert.Equal({1, 2}, ano.Single(Function(x) x.DadosAlunoEDisciplina.Disciplina.Id = 11).IdsMedidas.OrderBy(Function(x) x))

        ' The result is keyed by measure id, each entry holding the names of the subjects with
        ' that measure.
        Dim nomes = DL54_AcomodacoesAlunoService.GetNomeDisciplinasMedidas(2023, 1, New List(Of Integer) From {1, 2})
        Assert.Equal({"Matemática", "Português"}, nomes(1).OrderBy(Function(x) x))
        Assert.Equal({"Português"}, nomes(2))
        ' No measure ids give an empty result.
        Assert.Empty(DL54_AcomodacoesAlunoService.GetNomeDisciplinasMedidas(2023, 1, New List(Of Integer)))

        ' All four rows of student 1 in 2023, across both enrolments.
        Assert.Equal(4, DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplinas(1, 2023).Count)
        ' Only the three rows of enrolment 50.
        Assert.Equal(3, DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplinas(2023, 50, 2).Count)
        ' The only row outside enrolment 50 is the one of enrolment 49, sub-measure 1.
        Dim orfa = DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplinasOrfas(1, 2023, 50).Single()
        Assert.Equal(49, orfa.DadosAlunoDisciplina.IdMatricula)
        Assert.Equal(1, orfa.IdAcomodacao)

        ' The form lists the active sub-measures, and an inactive one only where the student has it.
        TestDb.Exec("UPDATE dl54_acomodacao SET ativa = false WHERE id = 2")
        ' Sub-measure 2 stays listed although inactive because the student has it; the inactive 4
        ' is not listed.
        Dim form = DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplina(Dados(10), True)
        Assert.Equal({1, 2, 3}, form.Select(Function(x) x.Acomodacao.Id).OrderBy(Function(x) x))
        ' An active sub-measure the student does not have comes with Id 0.
        Assert.Equal(0, form.Single(Function(x) x.Acomodacao.Id = 3).Id)
        ' Limited to measure 2, only its sub-measure 3 is listed.
        Assert.Equal({3}, DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplina(Dados(11), True, 2).Select(Function(x) x.Acomodacao.Id))
        Assert.Contains("importação", DL54_AcomodacoesAlunoService.GetMessageSubmedidasImportadas())
    End Sub

    <Fact>
    Public Sub Formulario_DeUmaMedida_SoTemAsSubMedidasDessaMedida()
        Gravar(Dados(10), Marcar(Dados(10), 1, 2))
        TestDb.Exec("UPDATE dl54_acomodacao SET ativa = false WHERE id = 2")
        ' Ids of the teacher's form for one measure, sorted for comparison.
        Dim form = Function(idMedida As Integer) DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplina(Dados(10), True, idMedida).Select(Function(x) x.Acomodacao.Id).OrderBy(Function(x) x)
        ' The student's own sub-measures of the other measure stay off; those of this one stay on, even when inactive.
        Assert.Equal({3}, form(2))
        Assert.Equal({1, 2}, form(1))
    End Sub

    <Fact>
    Public Sub Listagens_DaTurma()
        ' Adds student 2 on enrolment 60 in the same class 5 with sub-measure 1 in Matemática.
        GravarEMAEI(SubMedida(Dados(10), 1), SubMedida(Dados(11), 3), SubMedida(Dados(10, 2, 60), 1))

        ' Sub-measures of application 2, class 5: sub-measure 1 (students 1 and 2) and sub-measure
        ' 3.
        Dim turma = DL54_AcomodacoesAlunoService.GetAcomodacoesTurma(2, 5)
        Dim tempo = turma.Single(Function(x) x.Acomodacao.Id = 1)
        Assert.Equal("Acomodações curriculares", tempo.NomeMedida)
        ' Both students are grouped under one subject.
        Assert.Equal({1, 2}, tempo.DisciplinaAlunos.Single().IdsAlunos.OrderBy(Function(x) x))
        Assert.Equal(2, turma.Count)
        ' Another class or another application gives nothing.
        Assert.Empty(DL54_AcomodacoesAlunoService.GetAcomodacoesTurma(2, 6))
        Assert.Empty(DL54_AcomodacoesAlunoService.GetAcomodacoesTurma(3, 5))

        ' Student 2 has only sub-measure 1.
        Assert.Equal({1}, DL54_AcomodacoesAlunoService.GetAcomodacoesTurmaAlunoDisciplinas(2, 5, 2).Select(Function(x) x.Acomodacao.Id))
        ' In subject 11 only sub-measure 3 exists, held by student 1.
        Dim port = DL54_AcomodacoesAlunoService.GetAcomodacoesTurmaDisciplinaAluno(2, 5, 11, 0, 1).Single()
        Assert.Equal(3, port.Acomodacao.Id)
        Assert.Equal({1}, port.DisciplinaAlunos.Single().IdsAlunos)
    End Sub

    <Fact>
    Public Sub Logs_DasMarcacoes()
        Gravar(Dados(10), Marcar(Dados(10), 1, 2))
        Dim l = DL54_AcomodacoesAlunoService.GetAcomodacoesAlunoDisciplina(Dados(10), False).Where(Function(x) x.Acomodacao.Id = 2).ToList()
        l.Single().Deleted = True
        ' Saving the flagged row writes an unticking log entry.
        Gravar(Dados(10), l)
        Gravar(Dados(11), Marcar(Dados(11), 3))

        Dim todos = DL54_AcomodacoesAlunoLogService.GetLogs(2, 50)
        ' Two ticks and one untick in Matemática plus one tick in Português.
        Assert.Equal(4, todos.Count)
        Assert.Equal(3, todos.Where(Function(x) x.Grupo = "Matemática").Count)
        ' GrupoReduzido carries the subject's short name.
        Assert.Equal("PORT", todos.Single(Function(x) x.Grupo = "Português").GrupoReduzido)
        Dim desm = todos.Single(Function(x) x.Tipo = "Desmarcada")
        ' Built from the measure's category, the measure, the sub-measure's category and the
        ' sub-measure, joined by " - ".
        Assert.Equal("Medida Universal - Acomodações curriculares - Avaliação - Enunciados adaptados", desm.Descricao)
        ' The user field contains the login passed to the save.
        Assert.Contains("prof", desm.User)

        ' Filtering to one subject gives only its three entries, with an empty group name.
        Dim mat = DL54_AcomodacoesAlunoLogService.GetLogs(2, 50, 10, 0, 1)
        Assert.Equal({"Desmarcada", "Marcada", "Marcada"}, mat.Select(Function(x) x.Tipo).OrderBy(Function(x) x))
        Assert.All(mat, Sub(x) Assert.Equal("", x.Grupo))
        ' The same subject with another subject type gives no entries.
        Assert.Empty(DL54_AcomodacoesAlunoLogService.GetLogs(2, 50, 10, 0, 2))
    End Sub

    <Fact>
    Public Sub Fundamentacao_GravaELe()
        ' With no row saved an empty record comes back, with Id 0 and an empty justification.
        Dim vazia = DL54_FundamentacaoProfessorService.GetByAlunoDisciplina(Dados(10))
        Assert.Equal(0, vazia.Id)
        Assert.Equal("", vazia.Fundamentacao)

        DL54_FundamentacaoProfessorService.Save(Dados(10), "Lê devagar", "Textos curtos", 20, "prof", IP)
        DL54_FundamentacaoProfessorService.Save(Dados(11), "Escreve pouco", "Ditados", 20, "prof", IP)
        ' Another teacher's save keeps the first teacher and replaces the texts.
        DL54_FundamentacaoProfessorService.Save(Dados(10), "Lê muito devagar", "", 21, "prof2", IP)

        Dim f = DL54_FundamentacaoProfessorService.GetByAlunoDisciplina(Dados(10))
        Assert.True(f.Id > 0)
        ' Teacher 20 is kept from the first save, while the texts come from the last one.
        Assert.Equal(20, f.IdProfessor)
        Assert.Equal("Lê muito devagar", f.Fundamentacao)
        Assert.Equal("", f.EstrategiasDificuldades)
        ' A different enrolment is another key, so nothing is found.
        Assert.Equal(0, DL54_FundamentacaoProfessorService.GetByAlunoDisciplina(Dados(10, idMatricula:=49)).Id)

        Dim todas = DL54_FundamentacaoProfessorService.GetByAluno(2023, 1).OrderBy(Function(x) x.DadosAlunoDisciplina.Disciplina.Id).ToList()
        ' This listing returns the short names as NomeDisciplina, unlike the subject listing,
        ' which returns the full names.
        Assert.Equal({"MAT", "PORT"}, todas.Select(Function(x) x.DadosAlunoDisciplina.NomeDisciplina))
        Assert.Equal("Ditados", todas(1).EstrategiasDificuldades)
        ' What the listing gives keys the subject again.
        Assert.Equal(f.Id, DL54_FundamentacaoProfessorService.GetByAlunoDisciplina(todas(0).DadosAlunoDisciplina).Id)
        ' No rows exist for 2024.
        Assert.Empty(DL54_FundamentacaoProfessorService.GetByAluno(2024, 1))
    End Sub

End Class
