''' <summary>Importing the previous year's processes into the new year.</summary>
Public Class ImportTests

    ''' <summary>
    ''' xUnit builds one instance per fact, so Semear runs before each test.
    ''' </summary>
    Public Sub New()
        Semear()
    End Sub

    Private Shared Sub Questionario(idProcesso As Integer, idAluno As Integer, tipo As Integer)
        ' Inserts one 2023 questionnaire answer of the given type for a process and student; the
        ' parameters go as name/value pairs.
        TestDb.Exec("INSERT INTO dl54_questionariorespostas (tipo, idprocesso, idaluno, anoletivo, idquestionario, data, respostas) VALUES (@t, @p, @a, 2023, 'Q', '2024-01-10', '{}')",
                    "t", tipo, "p", idProcesso, "a", idAluno)
    End Sub

    Private Shared Function Item(idProcesso As Integer, idAluno As Integer, nome As String, pei As Boolean, pit As Boolean) As DL54_ProcessoParaImportar
        ' Copies the PEI and PIT flags into both the process and the import choices, so the
        ' request imports exactly the plans the process has.
        Dim p As New DL54_ProcessoSimples With {.Id = idProcesso, .IdAluno = idAluno, .IdSinalizacao = Sinalizacao(idProcesso), .PEI = pei, .PIT = pit}
        ' The fourth argument, 100 plus the student id, is the number shown in the report text, as
        ' in '102 Bruno Dias'.
        Return New DL54_ProcessoParaImportar(p, Nothing, nome, 100 + idAluno) With {.ImportarPEI = pei, .ImportarPIT = pit}
    End Function

    <Fact>
    Public Sub Importar_MapeiaMedidasAdaptaERecusa()
        ' Student 1 gets measures 1 and 3, student 2 measure 5, and student 3 measures 3, 4 and 5,
        ' all in 2023.
        Dim p1 = NovoProcesso(1, 2023, {1, 3})
        Dim p2 = NovoProcesso(2, 2023, {5})
        Dim p3 = NovoProcesso(3, 2023, {3, 4, 5})
        ' All three become PEI and homologated; only student 3 gets a PIT.
        TestDb.Exec("UPDATE dl54_processo SET pei = true, pit = (idaluno = 3), homologacao = '2023-11-01'")
        Questionario(p1, 1, 2)
        Questionario(p2, 2, 2)
        Questionario(p3, 3, 2)
        ' Carla's process gets a second questionnaire answer, of type 3.
        Questionario(p3, 3, 3)

        ' Imports from 2023 into 2024 on behalf of teacher 30, whose id is checked on the new
        ' referral below.
        Dim r = DL54_ImportService.Importar(2023, 2024, New List(Of DL54_ProcessoParaImportar) From {
            Item(p1, 1, "Ana Lopes", True, False), Item(p2, 2, "Bruno Dias", True, False), Item(p3, 3, "Carla Reis", True, True)}, 30, 2, "admin", "127.0.0.1")

        ' Measures 1 and 3 map to 11 and 13, while 4 and 5 have no 2024 counterpart. Bruno, with
        ' only 5, is left out; Carla, who keeps 3, is imported and also listed as adapted.
        Assert.Equal({1, 3}, r.Importados.Select(Function(x) x.Processo.IdAluno))
        Assert.Equal({2}, r.NaoImportadosPorFaltaMedidas.Select(Function(x) x.Processo.IdAluno))
        Assert.Equal({3}, r.ImportadosComAdaptacoesPorFaltaMedidas.Select(Function(x) x.Processo.IdAluno))
        Dim texto = r.GetAsString
        ' The summary counts imported against requested: 2 of 3.
        Assert.StartsWith("Registos importados: 2 de 3.", texto)
        Assert.Contains("103 Carla Reis", texto)
        Assert.Contains("não foram importados devido à configuração atual de medidas:" & Environment.NewLine & "102 Bruno Dias", texto)

        ' The copies: new referral of the importing teacher, measures of 2024, unapproved, PIT dropped where its measure is gone.
        Dim n1 = DL54_Service.GetIdProcessoAtivo(1, 2024)
        Dim c1 = DL54_Service.GetProcessoCompletoById(n1)
        Assert.Equal(30, CInt(TestDb.Scalar("SELECT idprofessor FROM dl54_sinalizacao WHERE id = @s", "s", Sinalizacao(n1))))
        ' Ana's measures 1 and 3 became 11 and 13.
        Assert.Equal({11, 13}, c1.Medidas.Select(Function(x) x.IdMedida).OrderBy(Function(x) x))
        Assert.True(c1.TemPEI)
        ' Approval data is not carried over: the new process has no homologation and its PEI has
        ' no date.
        Assert.Null(c1.Homologacao)
        Assert.Equal(2024, c1.PEI.AnoLetivo)
        Assert.Null(c1.PEI.Data)
        Dim c3 = DL54_Service.GetProcessoCompletoById(DL54_Service.GetIdProcessoAtivo(3, 2024))
        ' Of Carla's 3, 4 and 5, only 13 survives.
        Assert.Equal({13}, c3.Medidas.Select(Function(x) x.IdMedida))
        Assert.False(c3.TemPIT)
        Assert.Null(c3.PIT)
        ' 0 means student 2 has no active 2024 process.
        Assert.Equal(0, DL54_Service.GetIdProcessoAtivo(2, 2024))
        ' All three 2023 processes keep their homologation.
        Assert.Equal(3, CInt(TestDb.Scalar("SELECT count(*) FROM dl54_processo WHERE anoletivo = 2023 AND homologacao IS NOT NULL")))
        Assert.Contains("Criada sinalização (importação do ano anterior)", DL54_ProcessoLogService.GetLogsAluno(2024, 1).Select(Function(x) x.Descricao))

        ' A Nothing list is accepted and counts zero to import.
        Assert.Equal(0, DL54_ImportService.Importar(2023, 2024, Nothing, 30, 2, "admin", "127.0.0.1").TotalAImportar)
    End Sub

    ''' <summary>Classes of both years, sub-measures of 2023 and 2024, and student 1's 2023 sub-measures and justification.</summary>
    Private Shared Sub SubMedidas()
        ' Classes: student 1 in 7A (2023) and 8A (2024); student 2 only in 2023; student 3 in 2024 but ignored.
        TestDb.Exec("INSERT INTO regular.ano (pk_ano, nome, nivelensino) VALUES (7, '7', 'Básico'), (8, '8', 'Básico');" &
                    "INSERT INTO regular.turma (pk_turma, anolectivo, nome, fk_ano) VALUES (70, 2023, 'A', 7), (80, 2024, 'A', 8);" &
                    "INSERT INTO regular.matricula (pk_matricula, fk_aluno, fk_turma) VALUES (700, 1, 70), (701, 2, 70), (800, 1, 80), (803, 3, 80)")
        ' Sub-measures of measure 3 in 2023 and their counterparts under measure 13 in 2024 ('Tutor' has none).
        TestDb.Exec("INSERT INTO dl54_acomodacaocategoria (id, descricao, ativa, anoletivo, idmedida) VALUES (1, 'Avaliação', true, 2023, 3), (2, 'Avaliação', true, 2024, 13);" &
                    "INSERT INTO dl54_acomodacao (id, idcategoria, descricao, ativa, anoletivo, idmedida) VALUES (1, 1, 'Tempo extra', true, 2023, 3), (2, 1, 'Tutor', true, 2023, 3), (3, 2, 'Tempo extra', true, 2024, 13);" &
                    "INSERT INTO dl54_acomodacaoaluno (idaluno, anoletivo, idturma, aplicacaoorigem, idmatricula, iddisciplina, idgrupo, idtipodisciplina, idacomodacao) VALUES " &
                    "(1, 2023, 70, 2, 700, 5, 0, 0, 1), (1, 2023, 70, 2, 700, 6, 0, 0, 2);" &
                    "INSERT INTO dl54_fundamentacaoalunodisciplina (idaluno, anoletivo, idturma, aplicacaoorigem, idmatricula, iddisciplina, idgrupo, idtipodisciplina, fundamentacao) VALUES (1, 2023, 70, 2, 700, 5, 0, 0, 'Lento')")
    End Sub

    <Fact>
    Public Sub Importar_CandidatosESubMedidas()
        SubMedidas()
        Dim p1 = NovoProcesso(1, 2023, {3})
        NovoProcesso(2, 2023, {3})
        NovoProcesso(3, 2023, {3})
        Questionario(p1, 1, 2)
        TestDb.Exec("UPDATE dl54_processo SET pei = true")

        ' Three 2023 processes with measure 3 exist, but only Ana's comes back; hers alone has a
        ' questionnaire answer.
        Dim candidatos = DL54_ImportService.GetAlunosParaImportar(2023, 2024, ProcessoTipoFiltroEnum.ComRelatorios, New List(Of Integer) From {3})
        Dim c = candidatos.Single
        Assert.Equal(1, c.Processo.IdAluno)
        Assert.Equal("Ana Lopes", c.NomeAluno)
        ' She has two 2023 sub-measure rows.
        Assert.True(c.TemSubMedidas)
        ' These processes are PEI but not homologated, so the state is Submetido.
        Assert.Equal(DL54_ProcessoEstado.Submetido, c.Estado)

        c.ImportarPEI = True
        c.ImportarSubMedidas = True
        Assert.Single(DL54_ImportService.Importar(2023, 2024, candidatos, 30, 2, "admin", "127.0.0.1").Importados)
        ' Only 'Tempo extra' has a 2024 counterpart (3, under measure 13), so 'Tutor' is not
        ' copied; class 70 and enrolment 700 become her 2024 class 80 and enrolment 800.
        Dim novas = TestDb.Scalar("SELECT string_agg(idacomodacao || '/' || idturma || '/' || idmatricula, ',') FROM dl54_acomodacaoaluno WHERE anoletivo = 2024")
        Assert.Equal("3/80/800", novas)
        ' The justification follows her to enrolment 800.
        Assert.Equal(800, CInt(TestDb.Scalar("SELECT idmatricula FROM dl54_fundamentacaoalunodisciplina WHERE anoletivo = 2024")))
        ' The 2023 rows stay in place.
        Assert.Equal(2, CInt(TestDb.Scalar("SELECT count(*) FROM dl54_acomodacaoaluno WHERE anoletivo = 2023")))
    End Sub

    <Fact>
    Public Sub Importar_SemSubMedidas_NaoAsCopia()
        SubMedidas()
        Dim p1 = NovoProcesso(1, 2023, {3})
        Questionario(p1, 1, 2)
        TestDb.Exec("UPDATE dl54_processo SET pei = true")

        ' Item leaves ImportarSubMedidas unset, so only the process is imported.
        Assert.Single(DL54_ImportService.Importar(2023, 2024, New List(Of DL54_ProcessoParaImportar) From {Item(p1, 1, "Ana Lopes", True, False)}, 30, 2, "admin", "127.0.0.1").Importados)
        ' The two sub-measures and the justification of 2023 as they were, and no copy in either year.
        Assert.Equal("1/2023,2/2023,1/2023", TestDb.Scalar("SELECT string_agg(id || '/' || anoletivo, ',' ORDER BY t, id) FROM " &
                                                       "(SELECT 1 t, id, anoletivo FROM dl54_acomodacaoaluno UNION ALL SELECT 2, id, anoletivo FROM dl54_fundamentacaoalunodisciplina) x"))
    End Sub

End Class
