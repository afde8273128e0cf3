Imports InovarMais.Core.Shared

''' <summary>School data per application, monitoring and global syntheses: one regular school
''' (classes A and B of 2024) and one vocational class (TP1), students 1-7, decided measures per process.</summary>
Public Class EscolaTests

    ''' <summary>
    ''' The academic year shared by every class, enrolment and current process in the data; Eva's
    ''' process is of 2023 and so falls outside it.
    ''' </summary>
    Private Const ANO As Integer = 2024
    ''' <summary>
    ''' Expected synthesis texts join their lines with the platform line break, the same break the
    ''' services write between lines.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine
    ''' <summary>
    ''' Regular class 10 (A) holds enrolments 500 Ana and 501 Bruno in situation 1, 502 Carla in
    ''' situation 2 and 504 Filipe in situation 4, and class 11 (B) holds 503 Carla. Offers 300-302
    ''' (Mathematics, Portuguese, French) belong to class 10 and 303 to class 11, each with one
    ''' shift, 400-403. Vocational class 20 (TP1) has Física (component 12, no group) and
    ''' Tecnologias (component 14, group 3), with enrolments 510 Duarte and 511 Eva. Each student's
    ''' third column is 100 plus the id.
    ''' </summary>
    Private Const ESCOLA As String =
        "INSERT INTO ident.Aluno VALUES (1,'Ana',101,'2010-03-15'),(2,'Bruno',102,'2010-11-02'),(3,'Carla',103,'2011-01-20'),(4,'Duarte',104,'2008-05-05'),(5,'Eva',105,'2008-12-31'),(6,'Filipe',106,'2010-06-01'),(7,'Gil',107,'2010-07-01');" &
        "INSERT INTO regular.Ano VALUES (7,'7.º','3.º Ciclo');" &
        "INSERT INTO regular.GrupoOpcaoDisciplinar VALUES (1,'Opção A','OA');" &
        "INSERT INTO regular.Turma (Pk_Turma, AnoLectivo, Fk_ProfessorDirectorTurma, Nome, Fk_Ano, Fk_Escola) VALUES (10,2024,50,'A',7,1),(11,2024,51,'B',7,1);" &
        "INSERT INTO regular.Disciplina VALUES (100,'Matemática','Mat','MAT'),(101,'Português','Port','PT'),(102,'Francês','Fr','FR');" &
        "INSERT INTO regular.MatrizCurricular VALUES (200,100,NULL,1),(201,101,NULL,2),(202,102,1,3);" &
        "INSERT INTO regular.CorrespondenciaTipoDisciplinasSecundario VALUES (202,4);" &
        "INSERT INTO regular.OfertaCurricular VALUES (300,200,10),(301,201,10),(302,202,10),(303,200,11);" &
        "INSERT INTO regular.OfertaTurno VALUES (400,300),(401,301),(402,302),(403,303);" &
        "INSERT INTO regular.OfertaProfessor VALUES (400,60,1),(401,60,0),(402,61,1);" &
        "INSERT INTO regular.Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_SituacaoDaMatricula, NumeroOrdemTurma) VALUES (500,1,10,1,1),(501,2,10,1,2),(502,3,10,2,3),(503,3,11,1,1),(504,6,10,4,4);" &
        "INSERT INTO regular.LinhaMatricula VALUES (500,400,1,'2024-09-15'),(500,401,1,'2024-09-15'),(500,402,1,'2024-09-15'),(501,400,1,'2024-09-15'),(501,401,5,'2024-10-01'),(502,400,1,'2024-09-15'),(503,403,1,'2024-11-01');" &
        "INSERT INTO profissional.Ano VALUES (10,'10.º','Secundário');" &
        "INSERT INTO profissional.Turma (Pk_Turma, AnoLectivo, Fk_ProfessorDirectorTurma, Nome, Fk_Ano, Fk_Escola) VALUES (20,2024,70,'TP1',10,1);" &
        "INSERT INTO profissional.Disciplina VALUES (110,'Física','FIS'),(111,'Tecnologias','TEC');" &
        "INSERT INTO profissional.MatrizCurricular VALUES (210,110,12,NULL),(211,111,14,3);" &
        "INSERT INTO profissional.DistribuicaoCurricular VALUES (220,210),(221,211);" &
        "INSERT INTO profissional.OfertaCurricular VALUES (310,220,20,100,1),(311,221,20,50,2);" &
        "INSERT INTO profissional.OfertaTurno VALUES (410,310),(411,311);" &
        "INSERT INTO profissional.ProfessorTurno VALUES (410,80,1),(411,80,1);" &
        "INSERT INTO profissional.Matricula (Pk_Matricula, Fk_Aluno, NumeroOrdemTurma) VALUES (510,4,1),(511,5,2);" &
        "INSERT INTO profissional.LinhaMatricula VALUES (510,410,1,'2024-09-15'),(510,411,1,'2024-09-15'),(511,410,1,'2024-09-15'),(511,411,5,'2024-10-01');"
    ' Ana: rejected by the EE; Duarte: homologated; Bruno: only proposed; Filipe: annulled enrolment;
    ' Gil: no class; Carla's process is an old revision; 99 has no identity; Eva's is of 2023.
    Private Const PROCESSOS As String =
        "INSERT INTO ident.DL54_Medida (Id, IdCategoria, Descricao, Ativa, Ordem, AnoLetivo) VALUES (1,1,'Diferenciação pedagógica',true,1,2024),(2,2,'Apoio tutorial',true,2,2024),(3,3,'Adaptações curriculares significativas',true,3,2024),(4,1,'Acomodações curriculares',true,4,2024);" &
        "INSERT INTO ident.DL54_Processo (Id, IdSinalizacao, IdAluno, AnoLetivo, Ativo, RTPAprovadoPorEE, Homologacao, PEI, NSE, RTP_ReduzTurma) VALUES " &
        "(1,1,1,2024,true,false,NULL,true,true,true),(2,2,4,2024,true,NULL,'2024-10-10',false,false,false),(3,3,2,2024,true,NULL,NULL,false,false,false)," &
        "(4,4,6,2024,true,NULL,NULL,false,false,false),(5,5,3,2024,false,NULL,NULL,false,false,false),(6,6,99,2024,true,NULL,NULL,false,false,false)," &
        "(7,7,5,2023,true,NULL,NULL,false,false,false),(8,8,7,2024,true,NULL,NULL,false,false,false);" &
        "INSERT INTO ident.DL54_ProcessoMedidas (IdProcesso, IdMedida, Proposta, Decidida) VALUES (1,1,true,true),(1,3,true,true),(1,4,true,true),(2,2,true,true),(3,1,true,false),(4,2,true,true),(5,2,true,true),(7,2,true,true);"

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so every test starts from an emptied database
    ''' holding only the school data; tests on processes add PROCESSOS themselves.
    ''' </summary>
    Public Sub New()
        TestDb.Reset()
        TestDb.Exec(ESCOLA)
    End Sub

#Region "School data per application"

    <Fact>
    Public Sub Regular_AlunosDisciplinasETurmaDoAluno()
        ' Carla (transferred) and Filipe (annulled) are not enrolled; the list is sorted by name.
        Dim alunos = DL54_Service_PorAplicacao.GetAlunosTurma(AppItem.INTERNET, 10)
        ' Only enrolments 500 and 501 stay; 502 (situation 2) and 504 (situation 4) drop although
        ' both are in class 10.
        Assert.Equal({"Ana", "Bruno"}, alunos.Select(Function(a) a.Nome))
        Assert.Equal({500, 501}, alunos.Select(Function(a) a.IdMatricula))
        ' Processo is the student's third identity column, 101 for Ana and 102 for Bruno, not an
        ' enrolment or process key.
        Assert.Equal({101, 102}, alunos.Select(Function(a) a.Processo))

        Dim disciplinas = DL54_Service_PorAplicacao.GetDisciplinasTurma(AppItem.INTERNET, 10)
        Assert.Equal({"Matemática", "Português", "Francês"}, disciplinas.Select(Function(d) d.NomeExtenso))
        ' Francês (matrix 202) is the only subject mapped to type 4 in
        ' CorrespondenciaTipoDisciplinasSecundario, and it comes third in the list.
        Assert.Equal(4, disciplinas(2).Disciplina.IdTipo)

        ' Carla moved from A to B: her latest enrolment gives the class.
        Dim t = DL54_Service_PorAplicacao.GetTurmaAluno(3, ANO)
        ' The name joins the year's name '7.º' with class name 'B' from enrolment 503, not 'A'
        ' from the earlier 502.
        Assert.Equal("7.º B", t.DadosTurma.NomeTurmaComAno)
        Assert.Equal(AppItem.INTERNET, t.DadosTurma.Aplicacao)
        Assert.Equal(503, t.IdMatricula)
        ' Gil has no class: only his id.
        Dim semTurma = DL54_Service_PorAplicacao.GetTurmaAluno(7, ANO)
        Assert.Equal(7, semTurma.IdAluno)
        ' With no enrolment the result is still returned, carrying the student id and an empty
        ' class with IdTurma 0.
        Assert.Equal(0, semTurma.DadosTurma.IdTurma)
    End Sub

    <Fact>
    Public Sub Profissional_AlunosDisciplinasETurmaDoAluno()
        Dim alunos = DL54_Service_PorAplicacao.GetAlunosTurma(AppItem.Profissional, 20)
        ' Eva is listed although her Tecnologias line has situation 5. Neither vocational
        ' enrolment row sets a class column; both have lines on shifts 410 and 411, whose offers
        ' are in class 20.
        Assert.Equal({"Duarte", "Eva"}, alunos.Select(Function(a) a.Nome))
        Assert.Equal({510, 511}, alunos.Select(Function(a) a.IdMatricula))

        ' Component 14 with an option group is the technical training.
        Dim disciplinas = DL54_Service_PorAplicacao.GetDisciplinasTurma(AppItem.Profissional, 20)
        ' Only Tecnologias, component 14 with group 3, gets the ' - F. Técnica' suffix; Física,
        ' component 12 with no group, keeps its plain name.
        Assert.Equal({"Física", "Tecnologias - F. Técnica"}, disciplinas.Select(Function(d) d.NomeExtenso))
        ' IdTipo comes from the component column of the vocational matrix: 12 and 14.
        Assert.Equal({12, 14}, disciplinas.Select(Function(d) d.Disciplina.IdTipo))

        Dim t = DL54_Service_PorAplicacao.GetTurmaAluno(4, ANO)
        Assert.Equal(AppItem.Profissional, t.DadosTurma.Aplicacao)
        Assert.Equal("10.º TP1", t.DadosTurma.NomeTurmaComAno)
        Assert.Equal(510, t.IdMatricula)
    End Sub

    <Fact>
    Public Sub DisciplinasDoProfessor_SoOfertasAtivas()
        ' Teacher 60's Portuguese offer is inactive; teacher 80 teaches both vocational subjects.
        Assert.Equal({100}, DL54_Service_PorAplicacao.GetDisciplinasProfessorActivo(AppItem.INTERNET, 60, 10).Select(Function(d) d.Id))
        ' Teacher 80 holds shifts 410 and 411, both with flag 1, so both vocational subjects
        ' return; the list is sorted here so the checks do not depend on the service's order.
        Dim prof = DL54_Service_PorAplicacao.GetDisciplinasProfessorActivo(AppItem.Profissional, 80, 20).OrderBy(Function(d) d.Id).ToList()
        Assert.Equal({110, 111}, prof.Select(Function(d) d.Id))
        ' IdGrupo is 0 where the matrix group is NULL (Física) and 3 for Tecnologias.
        Assert.Equal({0, 3}, prof.Select(Function(d) d.IdGrupo))
        ' Teacher 80 has rows only in the vocational tables, so asking the regular application for
        ' class 10 yields an empty list.
        Assert.Empty(DL54_Service_PorAplicacao.GetDisciplinasProfessorActivo(AppItem.INTERNET, 80, 10))
    End Sub

    <Fact>
    Public Sub AlunosDaDisciplina_SemLinhasAnuladas()
        ' Bruno's Portuguese line is annulled (situation 5); the shift filter keeps only its offer.
        Assert.Equal({"Ana"}, DL54_Service_PorAplicacao.GetAlunosTurmaDisciplina(AppItem.INTERNET, 10, 101, 0, 0, Nothing).Select(Function(a) a.Nome))
        ' Filtering on shift 400 keeps Carla: her enrolment 502 has situation 2, but her line on
        ' that shift has situation 1, so this query, unlike GetAlunosTurma, does not drop her.
        Assert.Equal({"Ana", "Bruno", "Carla"}, DL54_Service_PorAplicacao.GetAlunosTurmaDisciplina(AppItem.INTERNET, 10, 100, 0, 0, New List(Of Integer) From {400}).Select(Function(a) a.Nome))
        ' Shift 403 belongs to class 11's offer, so no student of class 10 matches.
        Assert.Empty(DL54_Service_PorAplicacao.GetAlunosTurmaDisciplina(AppItem.INTERNET, 10, 100, 0, 0, New List(Of Integer) From {403}))

        ' Group 3 with component 14 selects Tecnologias; Eva's line on shift 411 has situation 5,
        ' which leaves Duarte.
        Dim tec = DL54_Service_PorAplicacao.GetAlunosTurmaDisciplina(AppItem.Profissional, 20, 111, 3, 14, Nothing)
        Assert.Equal({"Duarte"}, tec.Select(Function(a) a.Nome))
        ' Processo is Duarte's identity column, 104.
        Assert.Equal(104, tec(0).Processo)
        ' A component the subject does not have finds no one.
        Assert.Empty(DL54_Service_PorAplicacao.GetAlunosTurmaDisciplina(AppItem.Profissional, 20, 111, 0, 12, Nothing))
    End Sub

    <Fact>
    Public Sub DisciplinasDoAlunoMatriculado()
        Dim ana = DL54_Service_PorAplicacao.GetDisciplinasAlunoMatriculado(AppItem.INTERNET, 500)
        ' Per enrolment, French carries its option group's name 'Opção A' in parentheses, whereas
        ' GetDisciplinasTurma gave it plain.
        Assert.Equal({"Matemática", "Português", "Francês (Opção A)"}, ana.Select(Function(d) d.NomeExtenso))
        ' Bruno's Portuguese line has situation 5, which leaves only Mathematics.
        Assert.Equal({"Matemática"}, DL54_Service_PorAplicacao.GetDisciplinasAlunoMatriculado(AppItem.INTERNET, 501).Select(Function(d) d.NomeExtenso))
        ' Carla's transferred enrolment counts only when the situation is ignored.
        Assert.Empty(DL54_Service_PorAplicacao.GetDisciplinasAlunoMatriculado(AppItem.INTERNET, 502))
        ' The third argument True ignores the enrolment situation; 502 has one line, on shift 400,
        ' hence one subject.
        Assert.Single(DL54_Service_PorAplicacao.GetDisciplinasAlunoMatriculado(AppItem.INTERNET, 502, True))

        ' Duarte's second, later line in Física gives the subject once.
        TestDb.Exec("INSERT INTO profissional.OfertaTurno VALUES (412,310); INSERT INTO profissional.LinhaMatricula VALUES (510,412,1,'2024-10-20')")
        ' Shift 412 is a second shift on offer 310, so Duarte now has two Física lines, yet each
        ' subject is returned once.
        Assert.Equal({"Física", "Tecnologias - F. Técnica"}, DL54_Service_PorAplicacao.GetDisciplinasAlunoMatriculado(AppItem.Profissional, 510).Select(Function(d) d.NomeExtenso))
        ' Eva's Tecnologias line has situation 5.
        Assert.Equal({"Física"}, DL54_Service_PorAplicacao.GetDisciplinasAlunoMatriculado(AppItem.Profissional, 511).Select(Function(d) d.NomeExtenso))
    End Sub

    <Fact>
    Public Sub NomesDisciplinasETurmasDasSubMedidas()
        ' Three requests: id 100 twice, with second argument 0 and then 1, and id 999, which
        ' exists in no subject table.
        Dim discips As New List(Of DL54_Disciplina) From {New DL54_Disciplina(100, 0, 0), New DL54_Disciplina(100, 1, 0), New DL54_Disciplina(999, 0, 0)}
        Dim comNome = DL54_Service_PorAplicacao.GetDisciplinasComNome(AppItem.INTERNET, discips)
        ' Two results come back: Mathematics once, and 'N/A' as both name and acronym for the
        ' unknown 999.
        Assert.Equal({"Matemática", "N/A"}, comNome.Select(Function(d) d.NomeExtenso))
        Assert.Equal({"MAT", "N/A"}, comNome.Select(Function(d) d.Sigla))
        ' The Mathematics entry kept is the one with IdGrupo 0.
        Assert.Equal(0, comNome(0).Disciplina.IdGrupo)
        ' The vocational application looks up its own subject table, where 110 has acronym 'FIS'.
        Assert.Equal("FIS", DL54_Service_PorAplicacao.GetDisciplinasComNome(AppItem.Profissional, New List(Of DL54_Disciplina) From {New DL54_Disciplina(110, 0, 12)})(0).Sigla)

        ' Builds a sub-measure that differs only in application and class; every other argument is
        ' fixed, including enrolment 500 and subject 100.
        Dim subMedida = Function(app As AppItem, idTurma As Integer) New DL54_Sub_MedidaAlunoDisciplina(0, 1, 0, Now, New DadosAlunoDisciplina(1, ANO, idTurma, app, 500, New DL54_Disciplina(100, 0, 0), ""), False, Now, "")
        Dim turmas = DL54_Service_PorAplicacao.GetTurmasDistintasFromSubMedidas(New List(Of DL54_Sub_MedidaAlunoDisciplina) From {
            subMedida(AppItem.INTERNET, 10), subMedida(AppItem.INTERNET, 10), subMedida(AppItem.Profissional, 20)})
        ' The key is the application's numeric value, '#', then the class id; the two identical
        ' class-10 entries collapse, so three inputs give two classes.
        Assert.Equal({"2#10", "3#20"}, turmas.Select(Function(t) t.KeyIdAppIdTurma))
        ' Here NomeTurmaComAno holds only the class name, 'A' and 'TP1', unlike the '7.º B' that
        ' GetTurmaAluno returns.
        Assert.Equal({"A", "TP1"}, turmas.Select(Function(t) t.NomeTurmaComAno))
    End Sub

#End Region

#Region "Monitoring"

    <Fact>
    Public Sub Monitorizacao_UmaLinhaPorProcessoAtivo()
        ' Adds measures 1-4 and processes 1-8 on top of the school data.
        TestDb.Exec(PROCESSOS)
        ' False keeps processes whose student has no valid enrolment, as Filipe and Gil show; the
        ' list is sorted by process id so it can be indexed below.
        Dim registos = DL54_MonitorizacaoService.GetRegistosMonitorizacao(ANO, False).OrderBy(Function(r) r.IdProcesso).ToList()
        ' Old revisions, students without identity and other years are left out; Gil has no class.
        Assert.Equal({1, 2, 3, 4, 8}, registos.Select(Function(r) r.IdProcesso))
        ' Names follow process order 1, 2, 3, 4, 8, not alphabetical order.
        Assert.Equal({"Ana", "Duarte", "Bruno", "Filipe", "Gil"}, registos.Select(Function(r) r.NomeAluno))
        ' Filipe still shows class A through his annulled enrolment 504, and Gil's class name is
        ' empty.
        Assert.Equal({"A", "TP1", "A", "A", ""}, registos.Select(Function(r) r.DadosTurma.Turma))
        ' Process 1 has RTPAprovadoPorEE false and reads 'Rejeitado'; process 2 has a homologation
        ' date and reads 'Aceite'; the rest, with both NULL, read 'Submetido' whether or not a
        ' measure was decided.
        Assert.Equal({"Rejeitado", "Aceite", "Submetido", "Submetido", "Submetido"}, registos.Select(Function(r) r.Estado))
        ' Ana's decided measures 1, 3 and 4 belong to categories 1, 3 and 1, so each category
        ' appears once.
        Assert.Equal({1, 3}, registos(0).Categorias.OrderBy(Function(c) c))
        ' Bruno's only measure, 1, is proposed but not decided, so it adds no category.
        Assert.Empty(registos(2).Categorias)
        ' These flags come from process 1's RTP_ReduzTurma, PEI and NSE columns, all true.
        Assert.True(registos(0).RedutorTurma AndAlso registos(0).PEI AndAlso registos(0).NSE)
        Assert.False(registos(1).RedutorTurma)
        ' NumeroProcesso is the student's identity column, 104 for Duarte, not the process id 2.
        Assert.Equal(104, registos(1).NumeroProcesso)
    End Sub

    <Fact>
    Public Sub Monitorizacao_ApenasMatriculados()
        TestDb.Exec(PROCESSOS)
        ' Filipe's enrolment is annulled and Gil has none.
        Dim registos = DL54_MonitorizacaoService.GetRegistosMonitorizacao(ANO, True)
        ' With True only Ana (500), Duarte (510) and Bruno (501) remain; the ids are sorted
        ' because the service's order is not checked.
        Assert.Equal({1, 2, 3}, registos.Select(Function(r) r.IdProcesso).OrderBy(Function(i) i))
        ' A year with no processes returns an empty list.
        Assert.Empty(DL54_MonitorizacaoService.GetRegistosMonitorizacao(2030, False))
    End Sub

#End Region

#Region "Global syntheses"

    ''' <summary>
    ''' Ana's expected text is a heading, then category 1 with measures 1 and 4, then category 3
    ''' with measure 3; every line, the last included, ends in a line break.
    ''' </summary>
    Private Shared Function TextoAna() As String
        Return "Beneficia das seguintes medidas de suporte à aprendizagem e à inclusão:" & NL &
            DL54_Medida_Categoria.Universais.DescricaoPlural & NL & " - Diferenciação pedagógica" & NL & " - Acomodações curriculares" & NL &
            DL54_Medida_Categoria.Adicionais.DescricaoPlural & NL & " - Adaptações curriculares significativas" & NL
    End Function

    ''' <summary>
    ''' Reads every row of a synthesis table as 'enrolment/period=text', joined by ' | ' and ordered
    ''' by enrolment then period; an empty table is asserted as Nothing, since string_agg over no
    ''' rows yields NULL.
    ''' </summary>
    Private Shared Function Sinteses(tabela As String, Optional colunaTexto As String = "MedidasApoio") As String
        Return CStr(TestDb.Scalar("SELECT string_agg(Fk_Matricula || '/' || Periodo || '=' || " & colunaTexto & ", ' | ' ORDER BY Fk_Matricula, Periodo) FROM " & tabela))
    End Function

    <Fact>
    Public Sub Sinteses_Regular_Periodos_AcrescentaAoTextoExistente()
        TestDb.Exec(PROCESSOS)
        ' An existing period-1 row for Ana with an appraisal and earlier text, so the test can
        ' show the measures are appended rather than overwriting it.
        TestDb.Exec("INSERT INTO regular.EquipaPedagogicaSintese VALUES (500, 1, 'Bom aluno', 'Texto anterior')")
        ' Arguments: False for the ordinary table, the year, class 10, period 1, and -1 as the
        ' skipped enrolment, which matches none.
        DL54_SintesesGlobaisService.AplicarMedidasTurmaPeriodos(False, ANO, 10, 1, -1, "prof", "127.0.0.1")

        ' Only Ana: Bruno has no decided measure, Carla none in the active process, Filipe's enrolment is annulled.
        Assert.Equal("500/1=Texto anterior" & NL & TextoAna(), Sinteses("regular.EquipaPedagogicaSintese"))
        ' The appraisal column is left as it was; only MedidasApoio changes.
        Assert.Equal("Bom aluno", TestDb.Scalar("SELECT ApreciacaoGlobal FROM regular.EquipaPedagogicaSintese"))
        Assert.Equal("Texto anterior" & NL & TextoAna(), DL54_SintesesGlobaisService.GetMedidasApoioEquipaPedagogica(False, 500, 1))
        ' Bruno has no row, and the getter returns an empty string rather than Nothing.
        Assert.Equal("", DL54_SintesesGlobaisService.GetMedidasApoioEquipaPedagogica(False, 501, 1))
    End Sub

    <Fact>
    Public Sub Sinteses_Regular_IntercalarEMatriculaIgnorada()
        TestDb.Exec(PROCESSOS)
        ' True targets the interim table; enrolment 500 is skipped, and as Ana is the only student
        ' with decided measures, nothing is written.
        DL54_SintesesGlobaisService.AplicarMedidasTurmaPeriodos(True, ANO, 10, 2, 500, "prof", "127.0.0.1")
        Assert.Null(Sinteses("regular.EquipaPedagogicaSintesesIntercalare"))

        ' The per-student call with the same enrolment 500 does write; the class call alone takes
        ' an enrolment to skip.
        DL54_SintesesGlobaisService.AplicarMedidasAlunoPeriodos(True, ANO, 1, 500, 2, "prof", "127.0.0.1")
        Assert.Equal("500/2=" & TextoAna(), Sinteses("regular.EquipaPedagogicaSintesesIntercalare"))
        Assert.Equal(TextoAna(), DL54_SintesesGlobaisService.GetMedidasApoioEquipaPedagogica(True, 500, 2))
        ' The interim flag chooses the table, so the ordinary table has nothing for period 2.
        Assert.Equal("", DL54_SintesesGlobaisService.GetMedidasApoioEquipaPedagogica(False, 500, 2))
    End Sub

    <Fact>
    Public Sub Sinteses_Regular_Semestres_GravaTambemNoPeriodoClassico()
        TestDb.Exec(PROCESSOS)
        ' Semester 5 with classic period 1 writes twice, under 5 and under period 1.
        DL54_SintesesGlobaisService.AplicarMedidasTurmaSemestres(ANO, 10, New OrganizacaoPeriodo With {.Id = 5, .PeriodoClassico = 1}, -1, "prof", "127.0.0.1")
        ' Semester 7 with classic period 0 writes only under 7, which gives three rows in all.
        DL54_SintesesGlobaisService.AplicarMedidasAlunoSemestres(ANO, 1, 500, New OrganizacaoPeriodo With {.Id = 7, .PeriodoClassico = 0}, "prof", "127.0.0.1")
        Assert.Equal({"500/1", "500/5", "500/7"}, Sinteses("regular.EquipaPedagogicaSintese").Split({" | "}, StringSplitOptions.None).Select(Function(s) s.Split("="c)(0)))
    End Sub

    <Fact>
    Public Sub Sinteses_Texto_DasMedidasDecididas()
        TestDb.Exec(PROCESSOS)
        ' Only decided measures of the 2024 active process count, and the text matches Ana's
        ' expected text exactly.
        Assert.Equal(TextoAna(), DL54_SintesesGlobaisService.GetMedidasAlunoTextoParaSinteses(ANO, 1))
        ' Existing text comes first, joined to the measures by a line break; an empty existing
        ' text adds no leading break.
        Assert.Equal("A" & NL & TextoAna(), DL54_SintesesGlobaisService.GetAndBuildTextoParaSinteses("A", ANO, 1))
        Assert.Equal(TextoAna(), DL54_SintesesGlobaisService.GetAndBuildTextoParaSinteses("", ANO, 1))
        ' Bruno's measure is only proposed.
        Assert.Equal("", DL54_SintesesGlobaisService.GetMedidasAlunoTextoParaSinteses(ANO, 2))
        ' Both services build the same text for Duarte's measure 2, so the vocational tests
        ' compute their expectation through the regular service.
        Assert.Equal(DL54_SintesesGlobaisService.GetMedidasAlunoTextoParaSinteses(ANO, 4), DL54_SintesesGlobaisProfissionalService.GetMedidasAlunoTextoParaSinteses(ANO, 4))
    End Sub

    <Fact>
    Public Sub Sinteses_Profissional_PeriodosESemestres()
        TestDb.Exec(PROCESSOS)
        Dim texto = DL54_SintesesGlobaisService.GetMedidasAlunoTextoParaSinteses(ANO, 4)
        ' Arguments: the year, class 20, period 1, -1 as the skipped enrolment, the user, False
        ' for not interim, and an empty moment.
        DL54_SintesesGlobaisProfissionalService.AplicarMedidasTurmaPeriodos(ANO, 20, 1, -1, "prof", False, "")
        ' Eva has no decided measure of 2024. A second run appends to the same row.
        Assert.Equal("510/1=" & texto, Sinteses("profissional.EquipaPedagogicaSintese", "Observacoes"))
        ' The per-student run on the same enrolment and period appends a line break and the text
        ' to the existing row instead of adding a row.
        DL54_SintesesGlobaisProfissionalService.AplicarMedidasAlunoPeriodos(ANO, 20, 4, 510, 1, "prof", False, "")
        Assert.Equal("510/1=" & texto & NL & texto, Sinteses("profissional.EquipaPedagogicaSintese", "Observacoes"))
        ' Vocational rows also store the student (4) and class (20).
        Assert.Equal({4, 20}, {CInt(TestDb.Scalar("SELECT Fk_Aluno FROM profissional.EquipaPedagogicaSintese")), CInt(TestDb.Scalar("SELECT Fk_Turma FROM profissional.EquipaPedagogicaSintese"))})

        ' Semesters write under the moment only; the ignored enrolment is skipped.
        DL54_SintesesGlobaisProfissionalService.AplicarMedidasTurmaSemestres(ANO, 20, New OrganizacaoPeriodo With {.Id = 9, .PeriodoClassico = 2}, -1, "prof", False, "")
        ' Enrolment 510 is skipped, so semester 8 writes nothing.
        DL54_SintesesGlobaisProfissionalService.AplicarMedidasTurmaSemestres(ANO, 20, New OrganizacaoPeriodo With {.Id = 8, .PeriodoClassico = 2}, 510, "prof", False, "")
        ' Only the period-1 and semester-9 rows exist; classic period 2 added no row under 2,
        ' unlike the regular semester call.
        Assert.Equal({"510/1", "510/9"}, Sinteses("profissional.EquipaPedagogicaSintese", "Observacoes").Split({" | "}, StringSplitOptions.None).Select(Function(s) s.Split("="c)(0)))
    End Sub

    <Fact>
    Public Sub Sinteses_Profissional_Intercalar()
        TestDb.Exec(PROCESSOS)
        Dim texto = DL54_SintesesGlobaisService.GetMedidasAlunoTextoParaSinteses(ANO, 4)
        ' Interim run for moment 'M1' with period 0.
        DL54_SintesesGlobaisProfissionalService.AplicarMedidasTurmaPeriodos(ANO, 20, 0, -1, "prof", True, "M1")
        ' In interim mode the per-student semester call appends to the same M1 row instead of
        ' writing under semester 9.
        DL54_SintesesGlobaisProfissionalService.AplicarMedidasAlunoSemestres(ANO, 20, 4, 510, New OrganizacaoPeriodo With {.Id = 9, .PeriodoClassico = 0}, "prof", True, "M1")
        ' A single interim row, keyed by moment, enrolment, student and class, holds the text
        ' twice.
        Assert.Equal("M1/510/4/20=" & texto & NL & texto,
                     CStr(TestDb.Scalar("SELECT string_agg(Fk_MomentoAvaliacao || '/' || Fk_Matricula || '/' || Fk_Aluno || '/' || Fk_Turma || '=' || Observacoes, ' | ') FROM profissional.SinteseIntercalar")))
        ' Interim mode leaves the ordinary vocational synthesis table empty.
        Assert.Null(Sinteses("profissional.EquipaPedagogicaSintese", "Observacoes"))
    End Sub

#End Region

End Class
