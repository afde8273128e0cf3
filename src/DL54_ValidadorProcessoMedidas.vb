' Validates the measures proposed or decided for a student's process. Each measure falls into one
' of three categories: universal, selective or additional. Every public entry point reduces its
' input to category flags and measure ids, then funnels into ValidateMedidasByTipo. That method
' collects error messages in a fixed order: justification, category precedence, PIT
' complementarity, then insufficiency text. A non-empty list becomes a failed ValidationResult
' whose messages are separated by blank lines. A shared per-year cache maps four internal codes to
' their associated measure ids; VerificaEstadoProcessoMedidas uses it to derive flags from decided
' measures.
Imports InovarWebServices.Variaveis
Imports InovarDal
Imports ServiceStack.OrmLite
Imports DL54.DL54_MedidasService
Imports DL54.DL54_ConstantesMedidas

Public Class DL54_ValidadorProcessoMedidas

    ''' <summary>
    ''' Keyed by school year; each inner dictionary maps an internal code to the ids of its
    ''' associated measures. It is shared by all callers, and the shown code never removes or
    ''' refreshes an entry.
    ''' </summary>
    Private Shared _cods As New Dictionary(Of Integer, Dictionary(Of Integer, List(Of Integer)))

    ''' <summary>
    ''' Loads a year's map from the service on first request for that year and returns the stored
    ''' instance afterwards. Holding the lock across the check and the load means concurrent first
    ''' callers for one year trigger a single load.
    ''' </summary>
    Friend Shared Function GetCodsInternosEMedidasAssociadas(anoLetivo As Integer) As Dictionary(Of Integer, List(Of Integer))
        'cache
        SyncLock _cods
            If _cods Is Nothing OrElse Not _cods.ContainsKey(anoLetivo) Then
                _cods(anoLetivo) = DL54_MedidasService.GetCodsInternosEMedidasAssociadas(anoLetivo, COD_INTERNO.ADAPTACOES_SIGNIFICATIVAS_CURRICULO, COD_INTERNO.AUTONOMIA_PESSOAL_SOCIAL_ORIENTACAO_PROF, COD_INTERNO.ENSINO_ESTRUTURADO, COD_INTERNO.PIT)
            End If
            Return _cods(anoLetivo)
        End SyncLock
    End Function

    ''' <summary>
    ''' Derives state flags only from decided, non-universal measures. A code-specific flag is set
    ''' when any such measure's id is among that code's associated ids. A code absent from the
    ''' cached map leaves its flag at the default.
    ''' </summary>
    Friend Shared Function VerificaEstadoProcessoMedidas(anoLetivo As Integer, medidas As List(Of DL54_ProcessoMedidas)) As DL54_ProcessoCompletoEstadoMedidas

        Dim estado As New DL54_ProcessoCompletoEstadoMedidas

        'verificar selecionadas seletivas e adicionais

        Dim selectedMedidas = medidas.FindAll(Function(x) x.IdCategoria <> DL54_Medida_Categoria.Universais.Id AndAlso x.Decidida)
        ' Selective and additional flags come from the filtered list, so proposed-only measures
        ' never set them.
        estado.MedidasSeletivas = selectedMedidas.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Seletivas.Id)
        estado.MedidasAdicionais = selectedMedidas.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Adicionais.Id)
        ' With neither category decided, the code-specific flags stay at their defaults and the
        ' cache is not consulted.
        If Not estado.MedidasSeletivas AndAlso Not estado.MedidasAdicionais Then
            Return estado
        End If

        ' Example: if the map holds PIT -> {10, 11} and a decided additional measure has IdMedida
        ' 11, MedidaPIT becomes True.
        Dim associados = GetCodsInternosEMedidasAssociadas(anoLetivo)
        If associados.ContainsKey(COD_INTERNO.ADAPTACOES_SIGNIFICATIVAS_CURRICULO) Then
            estado.AdaptacoesSignificativas = selectedMedidas.Any(Function(x) associados(COD_INTERNO.ADAPTACOES_SIGNIFICATIVAS_CURRICULO).Contains(x.IdMedida))
        End If
        If associados.ContainsKey(COD_INTERNO.PIT) Then
            estado.MedidaPIT = selectedMedidas.Any(Function(x) associados(COD_INTERNO.PIT).Contains(x.IdMedida))
        End If
        If associados.ContainsKey(COD_INTERNO.AUTONOMIA_PESSOAL_SOCIAL_ORIENTACAO_PROF) Then
            estado.DesenvolvimentoAutonomiaPessoalSocial = selectedMedidas.Any(Function(x) associados(COD_INTERNO.AUTONOMIA_PESSOAL_SOCIAL_ORIENTACAO_PROF).Contains(x.IdMedida))
        End If
        If associados.ContainsKey(COD_INTERNO.ENSINO_ESTRUTURADO) Then
            estado.EnsinoEstruturado = selectedMedidas.Any(Function(x) associados(COD_INTERNO.ENSINO_ESTRUTURADO).Contains(x.IdMedida))
        End If

        Return estado

    End Function

    ''' <summary>
    ''' Validates sub-measures as decided (propostas False). A null or empty list is valid without
    ''' any check, not even the justification text.
    ''' </summary>
    Public Shared Function ValidateSubMedidasEMAEI(
                idProcesso As Integer,
                anoLetivo As Integer,
                subMedidasAluno As List(Of DL54_SubMedidasAlunoDisciplina),
                textoFundamentacao As String,
                labelFundamentacao As String,
                textoInsuficiencia As String,
                labelInsuficiencia As String
           ) As InovarServices.ValidationResult
        If subMedidasAluno Is Nothing OrElse Not subMedidasAluno.Any Then
            Return InovarServices.ValidationResult.ValidResult
        End If
        ' A sub-measure counts only if at least one of its accommodation-discipline links is not
        ' deleted. Its parent measure id is what gets validated, once per distinct parent.
        Dim categoriasSelecionadas = (From x As DL54_SubMedidasAlunoDisciplina In subMedidasAluno Where (x.AcomodacoesAlunosDisciplinas.Any(Function(z) Not z.Deleted)) Select x.Acomodacao.IdMedidaParent).Distinct.ToList
        Return ValidateSubMedidas(False, idProcesso, anoLetivo, categoriasSelecionadas, textoFundamentacao, labelFundamentacao, textoInsuficiencia, labelInsuficiencia)
    End Function

    ''' <summary>
    ''' Validates proposed accommodations; deleted ones are ignored and their parent measure ids are
    ''' deduplicated.
    ''' </summary>
    Public Shared Function ValidateSubMedidasPropostas(
                idProcesso As Integer,
                anoLetivo As Integer,
                subMedidasAluno As List(Of DL54_AlunoAcomodacoes),
                textoFundamentacao As String,
                nomeSeccaoFundamentacao As String
           ) As InovarServices.ValidationResult
        If subMedidasAluno Is Nothing OrElse Not subMedidasAluno.Any Then
            Return InovarServices.ValidationResult.ValidResult
        End If
        Dim categoriasSelecionadas = (From x As DL54_AlunoAcomodacoes In subMedidasAluno Where (Not x.Deleted) Select x.Acomodacao.IdMedidaParent).Distinct.ToList
        ' Insufficiency text and label are passed empty because ValidateMedidasByTipo checks
        ' insufficiency only when propostas is False.
        Return ValidateSubMedidas(True, idProcesso, anoLetivo, categoriasSelecionadas, textoFundamentacao, nomeSeccaoFundamentacao, "", "")
    End Function

    ''' <summary>
    ''' Validates parent measure ids against what the database already records for the process,
    ''' always with precedence checks enabled.
    ''' </summary>
    Private Shared Function ValidateSubMedidas(
                propostas As Boolean,
                idProcesso As Integer,
                anoLetivo As Integer,
                idsMedidas As List(Of Integer),
                textoFundamentacao As String,
                nomeSeccaoFundamentacao As String,
                textoInsuficiencia As String,
                nomeSeccaoInsuficiencia As String
           ) As InovarServices.ValidationResult


        ' Category state of only the submitted ids; it later feeds the "new additional measures"
        ' flag.
        Dim dbEstado = DL54_MedidasService.GetTiposCategoriasByIdsMedidas(idsMedidas)

        Dim decididas = DL54_Service.GetEstadoMedidasDecididas(idProcesso)

        ' Merges the submitted ids' categories with the process's decided state. Precedence is
        ' therefore judged on the combined set: a selective submission passes if a universal
        ' measure was already decided.
        Dim dbEstadoValid = dbEstado.GetEstadoComValidadas(decididas)

        Dim temUniversais = dbEstadoValid.MedidasUniversais
        Dim temSeletivas = dbEstadoValid.MedidasSeletivas
        Dim temAdicionais = dbEstadoValid.MedidasAdicionais

        'validar categorias a serem criadas
        Dim temAdicionaisNovas = Not propostas AndAlso dbEstado.MedidasAdicionais
        ' temAdicionaisNovas goes in the temAdicionaisEMAEI position. Insufficiency text is
        ' therefore required only when the submitted ids themselves include additional measures
        ' and this is not a proposal.
        Dim valid = ValidateMedidasByTipo(anoLetivo, propostas, temUniversais, temSeletivas, temAdicionais, temAdicionaisNovas, idsMedidas, textoFundamentacao, nomeSeccaoFundamentacao, textoInsuficiencia, nomeSeccaoInsuficiencia, True)

        If Not valid.Any Then
            Return InovarServices.ValidationResult.ValidResult
        End If

        ' Messages are separated by a blank line.
        Return InovarServices.ValidationResult.NotValidResult(String.Join(Environment.NewLine & Environment.NewLine, valid))

    End Function

    ''' <summary>
    ''' A null-safe early exit is not applied; an empty list is valid. Otherwise proposed and
    ''' decided measures are validated as separate subsets, and an item flagged both ways is checked
    ''' in both.
    ''' </summary>
    Public Shared Function ValidateMedidas(
               anoLetivo As Integer,
               selected As List(Of DL54_ProcessoMedidas),
               textoFundamentacao As String,
               labelFundamentacao As String,
               textoInsuficiencia As String,
               labelInsuficiencia As String,
               validaPrecedenciasEMAEI As Boolean
          ) As InovarServices.ValidationResult
        If Not selected.Any Then
            Return InovarServices.ValidationResult.ValidResult
        End If

        ' The proposal pass uses "propor" in messages and skips the insufficiency check.
        Dim validadeMedidasPropostas = ValidateMedidas(anoLetivo, selected.FindAll(Function(x) x.Proposta), True, textoFundamentacao, labelFundamentacao, textoInsuficiencia, labelInsuficiencia, validaPrecedenciasEMAEI)
        Dim validadeMedidasDecididas = ValidateMedidas(anoLetivo, selected.FindAll(Function(x) x.Decidida), False, textoFundamentacao, labelFundamentacao, textoInsuficiencia, labelInsuficiencia, validaPrecedenciasEMAEI)

        Return JoinErrosMedidas(validadeMedidasPropostas, validadeMedidasDecididas)
    End Function

    ''' <summary>
    ''' An empty subset returns no errors, so with no proposed measures the proposal pass adds
    ''' nothing, not even the justification error.
    ''' </summary>
    Private Shared Function ValidateMedidas(
               anoLetivo As Integer,
               selected As List(Of DL54_ProcessoMedidas),
               propostas As Boolean,
               textoFundamentacao As String,
               nomeSeccaoFundamentacao As String,
               textoInsuficiencia As String,
               nomeSeccaoInsuficiencia As String,
               validaPrecedenciasEMAEI As Boolean
          ) As List(Of String)
        If Not selected.Any Then
            Return New List(Of String)
        End If
        Dim temUniversais = selected.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Universais.Id)
        Dim temSeletivas = selected.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Seletivas.Id)
        Dim temAdicionais = selected.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Adicionais.Id)
        ' Only decided additional measures trigger the insufficiency requirement. The plain
        ' temAdicionais flag also counts proposed ones.
        Dim temAdicionaisEMAEI = selected.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Adicionais.Id AndAlso x.Decidida)
        Dim idsMedidas = selected.Select(Function(x) x.IdMedida).Distinct.ToList
        Return ValidateMedidasByTipo(anoLetivo, propostas, temUniversais, temSeletivas, temAdicionais, temAdicionaisEMAEI, idsMedidas, textoFundamentacao, nomeSeccaoFundamentacao, textoInsuficiencia, nomeSeccaoInsuficiencia, validaPrecedenciasEMAEI)
    End Function

    ''' <summary>
    ''' Rules: selective measures need a universal one, and additional measures need a selective
    ''' one. Only the first broken rule is reported. Traces: universal plus selective passes;
    ''' selective alone fails on universal; additional alone fails on selective. Additional plus
    ''' selective without universal reports only the universal message.
    ''' </summary>
    Private Shared Function ValidateMedidasPrecedencias(
               propostas As Boolean,
               temUniversais As Boolean,
               temSeletivas As Boolean,
               temAdicionais As Boolean,
               temAdicionaisEMAEI As Boolean
          ) As InovarServices.ValidationResult

        'validar precedências de medidas
        Dim strPropostas As String
        ' The verb fills both {0} slots, e.g. "Para propor medidas seletivas deve propor pelo
        ' menos uma universal."
        If propostas Then
            strPropostas = "propor"
        Else
            strPropostas = "validar"
        End If
        If Not temUniversais OrElse Not temSeletivas Then
            If temSeletivas Then
                If Not temUniversais Then
                    Return InovarServices.ValidationResult.NotValidResult(String.Format("Para {0} medidas seletivas deve {0} pelo menos uma universal.", strPropostas))
                End If
            Else
                If temAdicionais Then
                    'não é possível ter adicionais sem haver incoerencia com seletivas sem universais...
                    Return InovarServices.ValidationResult.NotValidResult(String.Format("Para {0} medidas adicionais deve {0} pelo menos uma seletiva.", strPropostas))
                End If
            End If
        End If
        Return InovarServices.ValidationResult.ValidResult

    End Function

    Private Shared Function ValidateMedidasByTipo(
               anoLetivo As Integer,
               propostas As Boolean,
               temUniversais As Boolean,
               temSeletivas As Boolean,
               temAdicionais As Boolean,
               temAdicionaisEMAEI As Boolean,
               idsMedidas As List(Of Integer),
               textoFundamentacao As String,
               nomeSeccaoFundamentacao As String,
               textoInsuficiencia As String,
               nomeSeccaoInsuficiencia As String,
               validaPrecedencias As Boolean
          ) As List(Of String)

        Dim errors = New List(Of String)
        'fundamentação sempre
        If String.IsNullOrWhiteSpace(textoFundamentacao) Then
            ' Required whenever this runs, which is only for a non-empty measure set.
            errors.Add(String.Format("A secção '{0}' é de preenchimento obrigatório.", nomeSeccaoFundamentacao))
        End If

        Dim strPropostas As String
        If propostas Then
            strPropostas = "propor"
        Else
            strPropostas = "validar"
        End If
        'precedencias 
        If validaPrecedencias Then
            ' Adds at most one precedence message.
            Dim precedencias = ValidateMedidasPrecedencias(propostas, temUniversais, temSeletivas, temAdicionais, temAdicionaisEMAEI)
            If Not precedencias.IsValid Then
                errors.Add(precedencias.Message)
            End If
        End If
        'validar complementaridades
        If temAdicionais Then
            'verificar complementaridades
            Dim medidas = DL54_MedidasService.LoadByCodigoInterno(anoLetivo, COD_INTERNO.PIT, COD_INTERNO.ADAPTACOES_SIGNIFICATIVAS_CURRICULO)
            ' The PIT check runs only when some additional measure is present. Both measures are
            ' looked up for the school year by internal code.
            Dim pit = medidas.Find(Function(x) x.CodigoInterno = COD_INTERNO.PIT)
            Dim adaptacoesSig = medidas.Find(Function(x) x.CodigoInterno = COD_INTERNO.ADAPTACOES_SIGNIFICATIVAS_CURRICULO)
            ' If either measure is not defined for the year, the check is skipped. Example: PIT id
            ' 7, adaptations id 9, ids {7, 3} gives an error; ids {7, 9} passes.
            If pit IsNot Nothing AndAlso adaptacoesSig IsNot Nothing AndAlso idsMedidas.Contains(pit.Id) AndAlso Not idsMedidas.Contains(adaptacoesSig.Id) Then
                errors.Add(String.Format("Para {0} '{1}' é necessário assinalar também '{2}'.", strPropostas, pit.Descricao, adaptacoesSig.Descricao))
            End If
        End If
        'validar insuficiencia para medidas adicionais
        If Not propostas Then
            ' Applies to validation only, and only when decided additional measures exist;
            ' whitespace-only text counts as empty.
            If temAdicionaisEMAEI AndAlso String.IsNullOrWhiteSpace(textoInsuficiencia) Then
                errors.Add("Para validar medidas adicionais é necessário preencher a secção: " & Environment.NewLine & String.Format("'{0}'", nomeSeccaoInsuficiencia))
            End If
        End If
        Return errors
    End Function

    ''' <summary>
    ''' Joins the two passes' messages. Union drops duplicates, so a missing justification found by
    ''' both passes appears once.
    ''' </summary>
    Private Shared Function JoinErrosMedidas(errosPropostas As List(Of String), errosDecididas As List(Of String)) As InovarServices.ValidationResult
        If Not errosPropostas.Any AndAlso Not errosDecididas.Any Then
            Return InovarServices.ValidationResult.ValidResult
        End If
        Dim allErrors = errosPropostas.Union(errosDecididas).ToArray
        If Not allErrors.Any Then
            Return InovarServices.ValidationResult.ValidResult
        End If
        Return InovarServices.ValidationResult.NotValidResult(String.Join(Environment.NewLine & Environment.NewLine, allErrors))
    End Function

    ''' <summary>
    ''' Returns the categories that would have to be added to satisfy precedence, without producing
    ''' messages. Unlike ValidateMedidasPrecedencias, additional measures here demand both earlier
    ''' categories. Examples: only additional gives [Universais, Seletivas]; only selective gives
    ''' [Universais]; only universal gives an empty list.
    ''' </summary>
    Public Shared Function CheckMedidasSemPrecedencia(selected As List(Of DL54_ProcessoMedidas)) As List(Of DL54_Medida_Categoria)
        Dim result As New List(Of DL54_Medida_Categoria)
        If Not selected.Any Then
            Return New List(Of DL54_Medida_Categoria)
        End If

        'validar precedências de medidas

        Dim temUniversais = selected.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Universais.Id)
        Dim temSeletivas = selected.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Seletivas.Id)
        Dim temAdicionais = selected.Any(Function(x) x.IdCategoria = DL54_Medida_Categoria.Adicionais.Id)

        ' Universal plus selective satisfies everything, additional or not.
        If temUniversais AndAlso temSeletivas Then
            Return result
        End If
        If temSeletivas OrElse temAdicionais Then
            If Not temUniversais Then
                result.Add(DL54_Medida_Categoria.Universais)
            End If
            If Not temSeletivas Then
                result.Add(DL54_Medida_Categoria.Seletivas)
            End If
        End If

        Return result

    End Function


    ''' <summary>
    ''' A ValidationResult that also carries ComMedidasDoAnoAnterior, which the constructor leaves
    ''' False.
    ''' </summary>
    Public Class ValidadorResult
        Inherits InovarServices.ValidationResult

        Public Property ComMedidasDoAnoAnterior As Boolean

        Public Sub New(valid As Boolean, msg As String)
            MyBase.New(valid, msg)
        End Sub

    End Class

End Class
