Imports InovarServices

''' <summary>The year's measures, sections and sub-measures, its set-up, its log, and the validation of measures.</summary>
Public Class ConfiguracaoTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this reset runs before every test and each one
    ''' starts from the same database. Tests below rely on that, for example by counting every row
    ''' of dl54_acomodacao or by expecting an empty 2023 log.
    ''' </summary>
    Public Sub New()
        TestDb.Reset()
    End Sub

    Private Shared Function NovaMedida(ano As Integer, descricao As String, categoria As DL54_Medida_Categoria, ordem As Integer, Optional codigo As Integer = 0) As DL54.DL54_Medida
        Return DL54_MedidasService.Save(New DL54.DL54_Medida(0, descricao, categoria, False, True, ordem, codigo, ano), "ana", "127.0.0.1")
    End Function

    ''' <summary>
    ''' Saves a new section under measure idMedida for that year, with the same user and address as
    ''' NovaMedida.
    ''' </summary>
    Private Shared Function NovaSeccao(ano As Integer, idMedida As Integer, descricao As String, ordem As Integer) As DL54_Categoria
        Return DL54_AcomodacoesService.SaveCategoria(New DL54_Categoria(0, descricao, False, True, ordem, ano, idMedida), "ana", "127.0.0.1")
    End Function

    ''' <summary>
    ''' The sub-measure takes its year and parent measure from the section, so the NovaSeccao call
    ''' that made the section fixes both.
    ''' </summary>
    Private Shared Function NovaSubMedida(seccao As DL54_Categoria, descricao As String, ordem As Integer) As DL54.DL54_Medida
        Return DL54_AcomodacoesService.Save(New DL54.DL54_Medida(0, descricao, seccao, False, True, ordem, 0, seccao.AnoLetivo, seccao.IdMedidaParent, True), "ana", "127.0.0.1")
    End Function

    ''' <summary>
    ''' Marks the sub-measure as applied to student 7 in that year; only the year and the
    ''' sub-measure vary, and the other columns are fixed. This row is what makes IsEmUso true for
    ''' the sub-measure and for its parent measure.
    ''' </summary>
    Private Shared Sub MarcaSubMedida(idAcomodacao As Integer, ano As Integer)
        TestDb.Exec("INSERT INTO dl54_acomodacaoaluno (idaluno, anoletivo, idturma, aplicacaoorigem, idmatricula, iddisciplina, idgrupo, idtipodisciplina, idacomodacao, data) " &
                    "VALUES (7, @a, 1, 1, 70, 5, 0, 1, @id, now())", "a", ano, "id", idAcomodacao)
    End Sub

    ''' <summary>
    ''' Gives the log descriptions of one year in the order GetLogs returns them; assertions that
    ''' compare whole sequences or take Last depend on that order.
    ''' </summary>
    Private Shared Function Descricoes(ano As Integer) As List(Of String)
        Return DL54_ConfigLogService.GetLogs(ano).Select(Function(l) l.Descricao).ToList()
    End Function

#Region "Measures"

    <Fact>
    Public Sub Medidas_CriaRenomeiaListaEApaga()
        Dim a = NovaMedida(2023, "Apoio tutorial", DL54_Medida_Categoria.Seletivas, 1)
        Dim b = NovaMedida(2023, "Diferenciação pedagógica", DL54_Medida_Categoria.Universais, 1)
        ' A measure of another year, which Load(2023) must leave out: the expected list below
        ' holds only the two 2023 names.
        NovaMedida(2022, "Outra", DL54_Medida_Categoria.Universais, 1)
        ' Ids grow with each save, so b, saved after a, has the larger one.
        Assert.True(a.Id > 0 AndAlso b.Id > a.Id)

        a.Descricao = "Apoio tutorial específico"
        DL54_MedidasService.Save(a, "ana", "127.0.0.1")
        Dim lidas = DL54_MedidasService.Load(2023).OrderBy(Function(x) x.Id).ToList()
        Assert.Equal({"Apoio tutorial específico", "Diferenciação pedagógica"}, lidas.Select(Function(x) x.Descricao))
        Assert.Same(DL54_Medida_Categoria.Seletivas, lidas(0).Categoria)
        ' a.Id is passed twice; the dictionary keeps one entry per measure, so three ids give a
        ' count of 2.
        Assert.Equal(2, DL54_MedidasService.GetNomeOrdemMedidasDictionary({a.Id, b.Id, a.Id}).Count)
        Assert.Equal("ana (127.0.0.1)", TestDb.Scalar("SELECT modifiedby FROM dl54_medida WHERE id = @id", "id", a.Id))

        DL54_MedidasService.Delete(a, "ana", "127.0.0.1")
        Assert.Null(DL54_MedidasService.LoadById(a.Id))
        ' One log entry per operation, oldest first: two additions, the rename with its old and
        ' new names, and the removal under the name the measure had by then.
        Assert.Equal({"Adicionada: Apoio tutorial", "Adicionada: Diferenciação pedagógica",
                      "Alterada de 'Apoio tutorial' para 'Apoio tutorial específico'", "Removida: Apoio tutorial específico"}, Descricoes(2023))
    End Sub

    <Fact>
    Public Sub Medidas_DesativarPropagaASeccoesESubMedidas_AtivarNao()
        Dim m = NovaMedida(2023, "Acomodações curriculares", DL54_Medida_Categoria.Universais, 1)
        Dim s = NovaSeccao(2023, m.Id, "Avaliação", 1)
        NovaSubMedida(s, "Tempo suplementar", 1)
        NovaSubMedida(s, "Enunciados adaptados", 2)

        ' Deactivating the measure is expected to also hide its section and both sub-measures from
        ' the loads called with True just below.
        DL54_MedidasService.AtivarDesativar(2023, m.Id, m.Descricao, False, "ana", "127.0.0.1")
        Assert.False(DL54_MedidasService.LoadById(m.Id).Ativa)
        Assert.Empty(DL54_AcomodacoesService.LoadCategorias(2023, m.Id, True))
        Assert.Empty(DL54_AcomodacoesService.Load(2023, True, m.Id))

        ' After reactivation only the measure is checked as active; the sub-measures are found by
        ' the load with False, and the log's last entry names the activation.
        DL54_MedidasService.AtivarDesativar(2023, m.Id, m.Descricao, True, "ana", "127.0.0.1")
        Assert.Equal(1, DL54_MedidasService.Load(2023, True).Count)
        Assert.Equal(2, DL54_AcomodacoesService.Load(2023, False, m.Id).Count)
        Assert.Equal("Ativada: Acomodações curriculares", Descricoes(2023).Last())
    End Sub

    <Fact>
    Public Sub Medidas_OrdemEProximaOrdemPorCategoria()
        ' With no Adicionais measure yet, the next order is 1.
        Assert.Equal(1, DL54_MedidasService.GetNextOrdem(DL54_Medida_Categoria.Adicionais.Id))
        Dim a = NovaMedida(2023, "A", DL54_Medida_Categoria.Adicionais, 1)
        Dim b = NovaMedida(2023, "B", DL54_Medida_Categoria.Adicionais, 2)
        ' Order 9 in another category; GetNextOrdem for Adicionais below does not take it into
        ' account.
        NovaMedida(2023, "C", DL54_Medida_Categoria.Universais, 9)

        a.Ordem = 4 : b.Ordem = 3
        ' After a is set to 4 and b to 3, the highest Adicionais order is 4, so GetNextOrdem gives
        ' 4 + 1 = 5. The filter on category id 3 yields B, A only if that id is Adicionais.
        DL54_MedidasService.UpdateOrdem(New List(Of DL54.DL54_Medida) From {a, b}, "ana", "127.0.0.1")
        Assert.Equal({"B", "A"}, DL54_MedidasService.Load(2023).Where(Function(x) x.IdCategoria = 3).OrderBy(Function(x) x.Ordem).Select(Function(x) x.Descricao))
        Assert.Equal(5, DL54_MedidasService.GetNextOrdem(DL54_Medida_Categoria.Adicionais.Id))
    End Sub

    <Fact>
    Public Sub Medidas_EmUsoPorProcessoOuPorSubMedidaDeAluno()
        Dim livre = NovaMedida(2023, "Livre", DL54_Medida_Categoria.Universais, 1)
        Dim noProcesso = NovaMedida(2023, "No processo", DL54_Medida_Categoria.Universais, 2)
        Dim comSub = NovaMedida(2023, "Com sub-medida", DL54_Medida_Categoria.Universais, 3)
        ' This measure is in use through a process row (proposed, not decided).
        TestDb.Exec("INSERT INTO dl54_processomedidas (idprocesso, idmedida, proposta, decidida) VALUES (1, @m, true, false)", "m", noProcesso.Id)
        Dim sub1 = NovaSubMedida(NovaSeccao(2023, comSub.Id, "S", 1), "X", 1)
        ' This measure is in use only through a student's mark on a sub-measure of one of its
        ' sections.
        MarcaSubMedida(sub1.Id, 2023)

        Assert.False(DL54_MedidasService.IsEmUso(livre.Id))
        Assert.True(DL54_MedidasService.IsEmUso(noProcesso.Id))
        Assert.True(DL54_MedidasService.IsEmUso(comSub.Id))
    End Sub

#End Region

#Region "Sections and sub-measures"

    <Fact>
    Public Sub SubMedidas_GuardaListaEAtivarSubMedidaAtivaSeccao()
        Dim m = NovaMedida(2023, "Acomodações curriculares", DL54_Medida_Categoria.Universais, 1)
        Dim s1 = NovaSeccao(2023, m.Id, "Avaliação", 1)
        Dim s2 = NovaSeccao(2023, m.Id, "Materiais", 2)
        Dim x1 = NovaSubMedida(s1, "Tempo suplementar", 1)
        Dim x2 = NovaSubMedida(s2, "Letra ampliada", 1)
        ' s1 holds one sub-measure with order 1, so its next order is 2; the order runs per
        ' section, since x2 sits in s2.
        Assert.Equal(2, DL54_AcomodacoesService.GetNextOrdem(s1.Id))
        Assert.Equal({"Avaliação", "Materiais"}, DL54_AcomodacoesService.LoadCategorias(2023, m.Id).OrderBy(Function(c) c.Ordem).Select(Function(c) c.Descricao))

        ' Section and its sub-measure off; LoadAtivas still brings back an id asked for.
        s2.Ativa = False
        ' With True here, the assertions below expect x2 to go inactive together with s2.
        DL54_AcomodacoesService.AtivarDesactivarCategoria(s2, True, "ana", "127.0.0.1")
        Assert.Equal({x1.Id}, DL54_AcomodacoesService.LoadAtivas(2023, New List(Of Integer)).Select(Function(x) x.Id))
        ' Asking for x2's id brings it back although it is inactive; the order of the result is
        ' not relied on, hence the OrderBy.
        Assert.Equal({x1.Id, x2.Id}, DL54_AcomodacoesService.LoadAtivas(2023, New List(Of Integer) From {x2.Id}).Select(Function(x) x.Id).OrderBy(Function(i) i))

        ' Activating the sub-measure activates its section again.
        Dim lida = DL54_AcomodacoesService.LoadByIds({x2.Id}).Single()
        lida.Ativa = True
        DL54_AcomodacoesService.AtivarDesactivar(lida, "ana", "127.0.0.1")
        Assert.Equal(2, DL54_AcomodacoesService.LoadCategorias(2023, m.Id, True).Count)
        ' Nothing as the id list behaves like the empty list: only active sub-measures are
        ' returned, and now both are active.
        Assert.Equal(2, DL54_AcomodacoesService.LoadAtivas(2023, Nothing).Count)

        lida.DisponivelDocentes = False
        ' The availability flag for teachers is saved on its own and reads back False.
        DL54_AcomodacoesService.AtivarDesactivarDisponivelDocentes(lida, "ana", "127.0.0.1")
        Assert.False(DL54_AcomodacoesService.LoadByIds({x2.Id}).Single().DisponivelDocentes)
    End Sub

    <Fact>
    Public Sub SubMedidas_ReordenaERenomeia()
        Dim m = NovaMedida(2023, "M", DL54_Medida_Categoria.Universais, 1)
        Dim s1 = NovaSeccao(2023, m.Id, "A", 1)
        Dim s2 = NovaSeccao(2023, m.Id, "B", 2)
        Dim x1 = NovaSubMedida(s1, "x1", 1)
        Dim x2 = NovaSubMedida(s1, "x2", 2)
        s1.Ordem = 2 : s2.Ordem = 1 : x1.Ordem = 2 : x2.Ordem = 1
        ' Sections and sub-measures are reordered by separate calls, each taking the list with its
        ' new Ordem values.
        DL54_AcomodacoesService.UpdateOrdemCategorias(New List(Of DL54_Categoria) From {s1, s2}, "ana", "127.0.0.1")
        DL54_AcomodacoesService.UpdateOrdem(New List(Of DL54.DL54_Medida) From {x1, x2}, "ana", "127.0.0.1")
        Assert.Equal({"B", "A"}, DL54_AcomodacoesService.LoadCategorias(2023, m.Id).OrderBy(Function(c) c.Ordem).Select(Function(c) c.Descricao))
        ' Load with Nothing as its flag still returns both sub-measures of the measure, x2 now
        ' first.
        Assert.Equal({"x2", "x1"}, DL54_AcomodacoesService.Load(2023, Nothing, m.Id).OrderBy(Function(c) c.Ordem).Select(Function(c) c.Descricao))

        x1.Descricao = "x1 novo"
        DL54_AcomodacoesService.Save(x1, "ana", "127.0.0.1")
        ' Renaming a sub-measure through Save logs an entry that contains the new description.
        Assert.Contains("Descrição: x1 novo", Descricoes(2023).Last())
    End Sub

    <Fact>
    Public Sub SubMedidas_ApagarSeccaoComOuSemSubMedidas_EmUso()
        Dim m = NovaMedida(2023, "M", DL54_Medida_Categoria.Universais, 1)
        Dim s1 = NovaSeccao(2023, m.Id, "A", 1)
        Dim s2 = NovaSeccao(2023, m.Id, "B", 2)
        Dim x1 = NovaSubMedida(s1, "x1", 1)
        Dim x2 = NovaSubMedida(s2, "x2", 1)
        Dim x3 = NovaSubMedida(s2, "x3", 2)
        MarcaSubMedida(x2.Id, 2023)
        ' x2 is in use because of the student mark; x3 has none.
        Assert.True(DL54_AcomodacoesService.IsEmUso(x2.Id))
        Assert.False(DL54_AcomodacoesService.IsEmUso(x3.Id))

        DL54_AcomodacoesService.Delete(x3, "ana", "127.0.0.1")
        ' True deletes s1 together with its sub-measure x1; with False, s2 goes but x2, which is
        ' in use, remains. Both calls report success.
        Assert.True(DL54_AcomodacoesService.DeleteCategoria(s1, True, "ana", "127.0.0.1"))
        ' Three sub-measures were made: x3 is deleted directly and x1 goes with s1, leaving only
        ' x2. PostgreSQL's count returns a bigint, hence 1L.
        Assert.True(DL54_AcomodacoesService.DeleteCategoria(s2, False, "ana", "127.0.0.1"))
        ' x1 went with its section; x2 stays, but without a section it is not listed.
        Assert.Equal(1L, TestDb.Scalar("SELECT count(*) FROM dl54_acomodacao"))
        Assert.Empty(DL54_AcomodacoesService.Load(2023, Nothing, m.Id))
        Assert.Empty(DL54_AcomodacoesService.LoadCategorias(2023, m.Id))
    End Sub

#End Region

#Region "Year set-up and log"

    <Fact>
    Public Sub Config_RecuperarPredefinidasUmaSoVez()
        ' A year with nothing saved has no records.
        Assert.False(DL54_ConfigService.TemRegistosNoAno(2023))
        ' The first True selects the default measures; with all copy flags False, the message
        ' holds only the defaults part.
        Dim res = DL54_ConfigService.RecuperarDeAno(True, 2022, 2023, False, False, False, "ana", "127.0.0.1")
        Assert.True(res.IsValid)
        Assert.Equal("Medidas predefinidas:" & Environment.NewLine & "Finalizado com sucesso", res.Message)

        Dim medidas = DL54_MedidasService.Load(2023)
        ' 15 measures, 5 in each of the three categories.
        Assert.Equal(15, medidas.Count)
        Assert.Equal({5, 5, 5}, medidas.GroupBy(Function(x) x.IdCategoria).OrderBy(Function(g) g.Key).Select(Function(g) g.Count()))
        Dim idAcomodacoes = DL54_MedidasService.GetIdMedidaAcomodacoesCurriculares(2023)
        Assert.Equal("Acomodações curriculares", DL54_MedidasService.LoadById(idAcomodacoes).Descricao)
        ' Right after the restore, the Acomodações curriculares measure is not active and neither
        ' measures nor sub-measures count as configured, although the official ones are present.
        Assert.False(DL54_MedidasService.IsMedidaAcomodacoesCurricularesAtiva(2023))
        Assert.False(DL54_ConfigService.ExistemMedidasConfiguradas(2023))
        Assert.False(DL54_ConfigService.ExistemAcomodacoesConfiguradas(2023))
        Assert.True(DL54_ConfigService.TemMedidasSubMedidasOficiaisNoAno(2023))
        Dim seccoes = DL54_AcomodacoesService.LoadCategorias(2023, idAcomodacoes)
        Assert.True(seccoes.Count > 1)
        ' Every restored section of that measure has at least one sub-measure.
        Assert.True(seccoes.All(Function(c) DL54_AcomodacoesService.Load(2023, Nothing, idAcomodacoes).Any(Function(a) a.Categoria.Id = c.Id)))

        ' A second restore adds nothing.
        DL54_ConfigService.RecuperarMedidasSubMedidasDefaults(2023, True, "ana", "127.0.0.1")
        Assert.Equal(15, DL54_MedidasService.Load(2023).Count)
        Assert.False(DL54_ConfigService.ExistemMedidasConfiguradas(2023))
    End Sub

    <Fact>
    Public Sub Config_CopiaMedidasESubMedidasDeOutroAno()
        ' Source measure with internal code 2, which the existing 2023 measure below shares.
        Dim m = NovaMedida(2022, "Acomodações curriculares", DL54_Medida_Categoria.Universais, 1, 2)
        NovaMedida(2022, "Apoio tutorial", DL54_Medida_Categoria.Seletivas, 2)
        Dim s = NovaSeccao(2022, m.Id, "Avaliação", 1)
        NovaSubMedida(s, "Tempo suplementar", 1)
        NovaSubMedida(s, "Leitura", 2)
        ' The target year already has the first measure (same code), spelled otherwise and inactive.
        Dim existente = DL54_MedidasService.Save(New DL54.DL54_Medida(0, "Acomodacoes  curriculares", DL54_Medida_Categoria.Universais, False, False, 7, 2, 2023), "ana", "127.0.0.1")
        ' Another measure of the target year has a section of the same name: it is not the one copied into.
        NovaSeccao(2023, NovaMedida(2023, "Tutoria", DL54_Medida_Categoria.Seletivas, 3).Id, "Avaliação", 1)

        ' Copies both measures and sub-measures from 2022 into 2023; the message has one part per
        ' kind, separated by a blank line.
        Dim res = DL54_ConfigService.RecuperarDeAno(2022, 2023, True, True, False, "ana", "127.0.0.1")
        Assert.True(res.IsValid, res.Message)
        Assert.Equal("Medidas:" & Environment.NewLine & "Finalizado com sucesso" & Environment.NewLine & Environment.NewLine &
                     "Sub-medidas:" & Environment.NewLine & "Finalizado com sucesso", res.Message)

        ' The existing measure keeps its id and name and takes the state and order of the source.
        Dim medidas = DL54_MedidasService.Load(2023).OrderBy(Function(x) x.Ordem).ToList()
        ' Ordered by Ordem: the existing measure moved from 7 to the source's order 1, then Apoio
        ' tutorial (2) and Tutoria (3). There are three measures, so no second Acomodações
        ' curriculares was added.
        Assert.Equal({"Acomodacoes  curriculares", "Apoio tutorial", "Tutoria"}, medidas.Select(Function(x) x.Descricao))
        Assert.Equal(existente.Id, medidas(0).Id)
        Assert.True(medidas(0).Ativa)
        Dim subs = DL54_AcomodacoesService.Load(2023, Nothing, existente.Id)
        Assert.Equal({"Leitura", "Tempo suplementar"}, subs.Select(Function(x) x.Descricao).OrderBy(Function(d) d))
        ' The sub-measures go into a new section named Avaliação under the existing measure, not
        ' into the 2022 section nor into Tutoria's section of the same name.
        Assert.True(subs.All(Function(x) x.Categoria.Descricao = "Avaliação" AndAlso x.Categoria.Id <> s.Id AndAlso x.Categoria.IdMedidaParent = existente.Id))
        ' The source year keeps its two sub-measures.
        Assert.Equal(2, DL54_AcomodacoesService.Load(2022, Nothing, m.Id).Count)
        Assert.True(DL54_ConfigService.ExistemAcomodacoesConfiguradas(2023) AndAlso DL54_ConfigService.TemRegistosNoAno(2023))
        ' One log entry per kind copied, so two; the source year 2022 is written as 2022/23.
        Assert.Equal(2, Descricoes(2023).Where(Function(d) d = "Recuperados os registos do ano letivo de 2022/23").Count())
    End Sub

    <Fact>
    Public Sub Config_RecusaCopiaDeAnoSemConfiguracaoOuSemEscolha()
        ' Nothing exists in 2022: each part reports that it has nothing to restore, the result is
        ' invalid, and no log entry is written.
        Dim res = DL54_ConfigService.RecuperarDeAno(2022, 2023, True, True, False, "ana", "127.0.0.1")
        Assert.False(res.IsValid)
        Assert.Equal("Medidas:" & Environment.NewLine & "Não existem medidas a recuperar." & Environment.NewLine & Environment.NewLine &
                     "Sub-medidas:" & Environment.NewLine & "Não existem sub-medidas a recuperar.", res.Message)
        Assert.Empty(Descricoes(2023))

        ' With no option chosen at all, a single message replaces the per-part messages.
        res = DL54_ConfigService.RecuperarDeAno(False, 2022, 2023, False, False, False, "ana", "127.0.0.1")
        Assert.False(res.IsValid)
        Assert.Equal("Não selecionou configurações a aplicar.", res.Message)
    End Sub

    <Fact>
    Public Sub ConfigLog_SoDoAnoPedido()
        NovaMedida(2023, "A", DL54_Medida_Categoria.Universais, 1)
        ' A 2024 measure, which must not appear in the 2023 log.
        NovaMedida(2024, "B", DL54_Medida_Categoria.Universais, 1)
        Dim logs = DL54_ConfigLogService.GetLogs(2023)
        Assert.Equal(1, logs.Count)
        Assert.Equal("Medidas", logs(0).Tipo)
        Assert.Equal("Adicionada: A", logs(0).Descricao)
        Assert.Equal("ana (127.0.0.1)", logs(0).User)
        ' Data is the time of the save, checked loosely against the clock.
        Assert.True(logs(0).Data > Now.AddMinutes(-5))
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Builds a selection for process 1 of measure idMedida in the given category, with its
    ''' proposed and decided flags; the remaining fields are fixed.
    ''' </summary>
    Private Shared Function PM(idMedida As Integer, categoria As DL54_Medida_Categoria, proposta As Boolean, decidida As Boolean) As DL54_ProcessoMedidas
        Return New DL54_ProcessoMedidas(0, 1, proposta, decidida, idMedida, categoria.Id, "", 1, "")
    End Function

    <Fact>
    Public Sub Validador_AceitaMedidasCompletas()
        Dim sel = New List(Of DL54_ProcessoMedidas) From {
            PM(1, DL54_Medida_Categoria.Universais, False, True), PM(6, DL54_Medida_Categoria.Seletivas, False, True)}
        ' A universal and a selective measure, both decided, with every text present, are
        ' accepted; nothing is restored into the database first.
        Dim res = DL54_ValidadorProcessoMedidas.ValidateMedidas(2023, sel, "Porque sim", "Fundamentação", "", "Insuficiência", True)
        Assert.True(res.IsValid, res.Message)
    End Sub

    <Fact>
    Public Sub Validador_ReuneTodosOsErros()
        ' Measures are looked up by internal code because their ids depend on the restore.
        DL54_ConfigService.RecuperarMedidasSubMedidasDefaults(2023, True, "ana", "127.0.0.1")
        Dim porCodigo = DL54_MedidasService.Load(2023).ToDictionary(Function(x) x.CodigoInterno, Function(x) x.Id)
        ' PIT decided without significant adaptations nor insufficiency text, no justification,
        ' an additional measure proposed with no selective one.
        Dim sel = New List(Of DL54_ProcessoMedidas) From {
            PM(porCodigo(1), DL54_Medida_Categoria.Universais, False, True),
            PM(porCodigo(13), DL54_Medida_Categoria.Adicionais, True, True)}
        ' A justification of a single space counts as missing and gives the first error.
        Dim res = DL54_ValidadorProcessoMedidas.ValidateMedidas(2023, sel, " ", "Fundamentação", "", "Insuficiência", True)
        Assert.False(res.IsValid)
        ' Errors are joined by blank lines. The last error holds a single newline before the
        ' section name, so splitting on two newlines keeps it whole.
        Dim erros = res.Message.Split({Environment.NewLine & Environment.NewLine}, StringSplitOptions.None)
        ' Six errors in a fixed order: the justification, then the proposal checks, then the
        ' validation checks, then the missing insufficiency text.
        Assert.Equal({"A secção 'Fundamentação' é de preenchimento obrigatório.",
                      "Para propor medidas adicionais deve propor pelo menos uma seletiva.",
                      "Para propor 'Plano individual de transição' é necessário assinalar também 'Adaptações curriculares significativas'.",
                      "Para validar medidas adicionais deve validar pelo menos uma seletiva.",
                      "Para validar 'Plano individual de transição' é necessário assinalar também 'Adaptações curriculares significativas'.",
                      "Para validar medidas adicionais é necessário preencher a secção: " & Environment.NewLine & "'Insuficiência'"}, erros)

        ' Without the precedence check and with the companion measure, only the texts remain.
        sel.Add(PM(porCodigo(12), DL54_Medida_Categoria.Adicionais, True, True))
        ' False skips the precedence check, so the missing selective measure no longer counts.
        ' With the justification and additional-measure texts filled and the code 12 measure
        ' added, no error remains.
        res = DL54_ValidadorProcessoMedidas.ValidateMedidas(2023, sel, "Texto", "Fundamentação", "Texto", "Insuficiência", False)
        Assert.True(res.IsValid, res.Message)
    End Sub

    <Fact>
    Public Sub Validador_SeletivasSemUniversaisECategoriasEmFalta()
        Dim sel = New List(Of DL54_ProcessoMedidas) From {PM(6, DL54_Medida_Categoria.Seletivas, True, False)}
        Dim res = DL54_ValidadorProcessoMedidas.ValidateMedidas(2023, sel, "Texto", "F", "", "I", True)
        ' A proposed selective measure without a universal one gives this single message.
        Assert.Equal("Para propor medidas seletivas deve propor pelo menos uma universal.", res.Message)

        ' An additional measure alone lacks both earlier categories, listed universal first; a
        ' universal measure alone lacks none.
        Assert.Equal({DL54_Medida_Categoria.Universais, DL54_Medida_Categoria.Seletivas},
                     DL54_ValidadorProcessoMedidas.CheckMedidasSemPrecedencia(New List(Of DL54_ProcessoMedidas) From {PM(11, DL54_Medida_Categoria.Adicionais, True, False)}))
        Assert.Empty(DL54_ValidadorProcessoMedidas.CheckMedidasSemPrecedencia(New List(Of DL54_ProcessoMedidas) From {PM(1, DL54_Medida_Categoria.Universais, True, False)}))
    End Sub

    <Fact>
    Public Sub Validador_SubMedidasContamComAsMedidasJaDecididas()
        Dim u = NovaMedida(2023, "U", DL54_Medida_Categoria.Universais, 1)
        Dim s = NovaMedida(2023, "S", DL54_Medida_Categoria.Seletivas, 1)
        ' A sub-measure whose parent is the selective measure s, so proposing it counts as
        ' proposing a selective measure for process 1.
        Dim sub1 As New DL54_AlunoAcomodacoes(New DL54.DL54_Medida(0, "x", Nothing, False, True, 1, 0, 2023, s.Id, True))
        Dim propostas As New List(Of DL54_AlunoAcomodacoes) From {sub1}
        Dim res = DL54_ValidadorProcessoMedidas.ValidateSubMedidasPropostas(1, 2023, propostas, "Texto", "F")
        Assert.Equal("Para propor medidas seletivas deve propor pelo menos uma universal.", res.Message)

        ' A universal measure already decided in the process satisfies the precedence.
        TestDb.Exec("INSERT INTO dl54_processomedidas (idprocesso, idmedida, proposta, decidida) VALUES (1, @m, false, true)", "m", u.Id)
        ' The same proposal is now valid because the universal measure is recorded as decided in
        ' process 1.
        Assert.True(DL54_ValidadorProcessoMedidas.ValidateSubMedidasPropostas(1, 2023, propostas, "Texto", "F").IsValid)

        ' The EMAEI path asks for the insufficiency text with a new additional measure; unticked ones count for nothing.
        Dim a = NovaMedida(2023, "A", DL54_Medida_Categoria.Adicionais, 1)
        ' Deciding s supplies the selective measure, so the only error left is the missing
        ' insufficiency text (given as "" with label I).
        TestDb.Exec("INSERT INTO dl54_processomedidas (idprocesso, idmedida, proposta, decidida) VALUES (1, @m, false, true)", "m", s.Id)
        Dim linha As New DL54_Sub_MedidaAlunoDisciplina(0, 0, 0, Now, Nothing, False, Nothing, "")
        Dim emaei As New List(Of DL54_SubMedidasAlunoDisciplina) From {
            New DL54_SubMedidasAlunoDisciplina(New DL54.DL54_Medida(0, "y", Nothing, False, True, 1, 0, 2023, a.Id, True), New List(Of DL54_Sub_MedidaAlunoDisciplina) From {linha})}
        Assert.Equal("Para validar medidas adicionais é necessário preencher a secção: " & Environment.NewLine & "'I'",
                     DL54_ValidadorProcessoMedidas.ValidateSubMedidasEMAEI(1, 2023, emaei, "Texto", "F", "", "I").Message)
        ' A line marked deleted no longer counts as proposing the additional measure, so the text
        ' is no longer required.
        linha.Deleted = True
        Assert.True(DL54_ValidadorProcessoMedidas.ValidateSubMedidasEMAEI(1, 2023, emaei, "Texto", "F", "", "I").IsValid)
    End Sub

#End Region

End Class
