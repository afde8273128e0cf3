''' <summary>
''' The official configuration that a school year can be restored to: the measures of Decree-Law
''' 54/2018 and the sections and sub-measures of the curricular accommodations.
''' </summary>
Public Class DL54_Defaults

    ''' <summary>
    ''' The fifteen measures of the law (articles 8 to 10), in the law's order, each official and
    ''' active, not yet saved (Id 0), with internal codes 1 to 15.
    ''' </summary>
    Public Shared Function DefaultMedidasOficiais(anoLetivo As Integer) As List(Of DL54_Medida)
        Dim porCategoria = {
            Tuple.Create(DL54_Medida_Categoria.Universais, {
                "Diferenciação pedagógica",
                "Acomodações curriculares",
                "Enriquecimento curricular",
                "Promoção do comportamento pró-social",
                "Intervenção com foco académico ou comportamental em pequenos grupos"}),
            Tuple.Create(DL54_Medida_Categoria.Seletivas, {
                "Percursos curriculares diferenciados",
                "Adaptações curriculares não significativas",
                "Apoio psicopedagógico",
                "Antecipação e reforço das aprendizagens",
                "Apoio tutorial"}),
            Tuple.Create(DL54_Medida_Categoria.Adicionais, {
                "Frequência do ano de escolaridade por disciplinas",
                "Adaptações curriculares significativas",
                "Plano individual de transição",
                "Desenvolvimento de metodologias e estratégias de ensino estruturado",
                "Desenvolvimento de competências de autonomia pessoal e social"})}

        Dim res As New List(Of DL54_Medida)
        Dim codigo = 0
        For Each c In porCategoria
            For i = 0 To c.Item2.Length - 1
                codigo += 1
                res.Add(New DL54_Medida(0, c.Item2(i), c.Item1, True, True, i + 1, codigo, anoLetivo))
            Next
        Next
        Return res
    End Function

    ''' <summary>
    ''' The official sections of the curricular accommodations measure (idMedida), each with its
    ''' sub-measures, all official, active and available to teachers, not yet saved (Id 0; the
    ''' sub-measures' IdCategoria is set once their section is saved).
    ''' </summary>
    Public Shared Function DefaultCategoriasEAcomodacoesOficiais(anoLetivo As Integer, idMedida As Integer) As Dictionary(Of InovarDal.IdentOrmModel.DL54_AcomodacaoCategoria, List(Of InovarDal.IdentOrmModel.DL54_Acomodacao))
        Dim seccoes = {
            Tuple.Create("Métodos e estratégias de ensino", {
                "Tarefas divididas em etapas mais curtas",
                "Instruções dadas de forma individualizada",
                "Lugar na sala de aula junto do professor"}),
            Tuple.Create("Modalidades e instrumentos de avaliação", {
                "Tempo suplementar na realização de provas",
                "Enunciados em formato adaptado",
                "Leitura dos enunciados"}),
            Tuple.Create("Materiais e recursos educativos", {
                "Materiais com letra ampliada",
                "Recursos tecnológicos de apoio"}),
            Tuple.Create("Organização do espaço e do equipamento", {
                "Remoção de barreiras à mobilidade",
                "Equipamento adaptado"})}

        Dim res As New Dictionary(Of InovarDal.IdentOrmModel.DL54_AcomodacaoCategoria, List(Of InovarDal.IdentOrmModel.DL54_Acomodacao))
        For s = 0 To seccoes.Length - 1
            Dim categoria As New InovarDal.IdentOrmModel.DL54_AcomodacaoCategoria(0, seccoes(s).Item1, True, True, s + 1, anoLetivo, idMedida)
            Dim itens = seccoes(s).Item2.Select(Function(d, i) New InovarDal.IdentOrmModel.DL54_Acomodacao(0, 0, d, True, True, i + 1, anoLetivo, idMedida, True)).ToList()
            res.Add(categoria, itens)
        Next
        Return res
    End Function

End Class
