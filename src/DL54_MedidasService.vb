' Manages each school year's catalogue of DL54 measures, stored as IdentOrmModel.DL54_Medida rows
' and turned into DL54_Medida objects by BuildMedidas. It reads, saves, reorders, activates,
' deactivates and deletes measures, and copies one year's set into another year. Deactivating or
' deleting a measure also updates or deletes the DL54_AcomodacaoCategoria and DL54_Acomodacao rows
' with the same IdMedida, on the same connection. Save reads the stored row first so that LogDiffs
' can compare old and new through DL54_ConfigLogService. Year recovery maps old Ids to new ones by
' CodigoInterno, or by description and category when CodigoInterno is 0.
Imports InovarDal
Imports InovarDal.IdentDataConnection
Imports InovarDal.IdentOrmModel
Imports ServiceStack.OrmLite

Public Class DL54_MedidasService

    ''' <summary>
    ''' Fixed CodigoInterno values that pick out specific measures in every year;
    ''' GetIdsMedidasFromTo treats a CodigoInterno of 0 as having no fixed code.
    ''' </summary>
    Public Const CodInternoAcomodacoesCurriculares As Integer = 2
    Public Const CodInternoAdaptacoesSignificativas As Integer = 12
    Public Const CodInternoEnsinoEstruturado As Integer = 14
    Public Const CodInternoAutonomiaPessoalSocial As Integer = 15
    Public Const CodInternoPIT As Integer = 13


    ''' <summary>
    ''' Opens its own connection for callers that have none, then delegates to the overload below.
    ''' </summary>
    Public Shared Function GetIdMedidaAcomodacoesCurriculares(anoLetivo As Integer) As Integer
        Using db = DBFactory.OpenDbConnection
            Return GetIdMedidaAcomodacoesCurriculares(db, anoLetivo)
        End Using
    End Function
    Public Shared Function GetIdMedidaAcomodacoesCurriculares(db As IDbConnection, anoLetivo As Integer) As Integer
        ' Matches the year, CodigoInterno 2 and Oficial = True, so a non-official measure with
        ' code 2 is never returned.
        Return db.GetScalar(Of IdentOrmModel.DL54_Medida, Integer)(Function(x) x.Id, Function(x) x.AnoLetivo = anoLetivo AndAlso x.CodigoInterno = CodInternoAcomodacoesCurriculares AndAlso x.Oficial = True)
    End Function
    Public Shared Function IsMedidaAcomodacoesCurricularesAtiva(anoLetivo As Integer) As Boolean
        ' Unlike the Id lookup, this does not filter on Oficial.
        Return IdentDataConnection.GetScalar(Of IdentOrmModel.DL54_Medida, Boolean)(Function(x) x.Ativa, Function(w) w.AnoLetivo = anoLetivo AndAlso w.CodigoInterno = CodInternoAcomodacoesCurriculares)
    End Function

#Region "Recuperar De Ano"

    ''' <summary>
    ''' Maps source-year measure Ids to target-year Ids; source Ids with no match are simply absent
    ''' from the result. Example: a source measure with CodigoInterno 13 maps to the first target
    ''' measure with code 13, and one with code 0 maps to the target measure with equal Descricao
    ''' and category.
    ''' </summary>
    Friend Shared Function GetIdsMedidasFromTo(anoLetivoTo As Integer, idsMedidasFrom As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        Dim res = New Dictionary(Of Integer, Integer)
        'Carregar bd
        Using db = DBFactory.OpenDbConnection
            'Carregar as medidas
            Dim medidasFrom = db.GetByIds(Of IdentOrmModel.DL54_Medida)(idsMedidasFrom)
            ' Load uses IdentDataConnection rather than the open db connection.
            Dim medidasTo = Load(anoLetivoTo)

            Dim lookUpNames = medidasTo.ToLookup(Function(x) x.CodigoInterno)
            'Fazer o look up
            For Each vFrom In medidasFrom
                'Do mapeamento
                If vFrom.CodigoInterno = 0 Then
                    ' Exact comparison of Descricao, with no trimming or normalising, unlike
                    ' RecuperarDeAno.
                    Dim vTo = medidasTo.Find(Function(x) x.Descricao = vFrom.Descricao AndAlso x.Categoria.Id = vFrom.IdCategoria)
                    If vTo IsNot Nothing Then res(vFrom.Id) = vTo.Id
                Else
                    If lookUpNames.Contains(vFrom.CodigoInterno) Then
                        res(vFrom.Id) = lookUpNames(vFrom.CodigoInterno).FirstOrDefault.Id
                    End If
                End If

            Next

        End Using

        Return res
    End Function
#End Region


#Region "Medidas"

    ''' <summary>
    ''' Returns the three categories in the fixed order Universais, Seletivas, Adicionais.
    ''' </summary>
    Private Shared Function GetCategoriasMedidas() As List(Of DL54_Medida_Categoria)

        Dim res = New List(Of DL54_Medida_Categoria)
        res.Add(DL54_Medida_Categoria.Universais)
        res.Add(DL54_Medida_Categoria.Seletivas)
        res.Add(DL54_Medida_Categoria.Adicionais)
        Return res
    End Function

    Public Shared Function LoadById(id As Integer) As DL54_Medida
        ' Nothing when LoadByIds yields no item for this id.
        Return LoadByIds({id}).FirstOrDefault
    End Function
    Public Shared Function Load(anoLetivo As Integer) As List(Of DL54_Medida)
        Dim fromBD = IdentDataConnection.Select(Of IdentOrmModel.DL54_Medida)(Function(x) x.AnoLetivo = anoLetivo)
        Return BuildMedidas(fromBD)
    End Function

    ''' <summary>
    ''' Filters on the exact Ativa value, so ativas = False returns only inactive measures.
    ''' </summary>
    Public Shared Function Load(anoLetivo As Integer, ativas As Boolean) As List(Of DL54_Medida)
        Dim fromBD = IdentDataConnection.Select(Of IdentOrmModel.DL54_Medida)(Function(x) x.AnoLetivo = anoLetivo AndAlso x.Ativa = ativas)
        Return BuildMedidas(fromBD)
    End Function

    Friend Shared Function BuildMedidas(fromBD As IEnumerable(Of IdentOrmModel.DL54_Medida)) As List(Of DL54_Medida)
        ' The category is resolved from IdCategoria through DL54_Medida_Categoria.FromID.
        Return fromBD.Select(Function(m) New DL54_Medida(m.Id, m.Descricao, DL54_Medida_Categoria.FromID(m.IdCategoria), m.Oficial, m.Ativa, m.Ordem, m.CodigoInterno, m.AnoLetivo)).ToList
    End Function
    ''' <summary>
    ''' Deactivation cascades Ativa = False to every acomodação category and acomodação row with
    ''' this IdMedida. Activation changes only the measure row, so those rows stay inactive.
    ''' </summary>
    Public Shared Sub AtivarDesativar(anoLetivo As Integer, idMedida As Integer, descricao As String, ativa As Boolean, user As String, ip As String)

        Dim userAndIp = InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip)

        Using db = DBFactory.OpenDbConnection
            'Ativar a Medida
            db.UpdateOnly(New IdentOrmModel.DL54_Medida With {.Ativa = ativa, .ModifiedBy = userAndIp, .ModifiedOn = Now}, Function(x) New With {.Ativa = x.Ativa, .ModifiedBy = x.ModifiedBy, .ModifiedOn = x.ModifiedOn}, Function(z) z.Id = idMedida)
            If ativa = False Then
                'Desativar os registos com esta medida a ativa                
                db.UpdateOnly(New DL54_AcomodacaoCategoria With {.Ativa = ativa, .ModifiedBy = userAndIp, .ModifiedOn = Now}, Function(x) New With {.Ativa = x.Ativa, .ModifiedBy = x.ModifiedBy, .ModifiedOn = x.ModifiedOn}, Function(z) z.IdMedida = idMedida)
                'Desativar os registos com esta medida a ativa
                db.UpdateOnly(New DL54_Acomodacao With {.Ativa = ativa, .ModifiedBy = userAndIp, .ModifiedOn = Now}, Function(x) New With {.Ativa = x.Ativa, .ModifiedBy = x.ModifiedBy, .ModifiedOn = x.ModifiedOn}, Function(z) z.IdMedida = idMedida)


            End If
        End Using
        ' Logs the descricao passed in, which is not re-read from the database, and only after the
        ' connection is closed.
        DL54_ConfigLogService.AtivadaDesativada("Medidas", ativa, descricao, anoLetivo, user, ip)


    End Sub

    ''' <summary>
    ''' An Id of 0 means a new measure: original stays Nothing and LogDiffs records a creation.
    ''' Otherwise the stored row is read before saving so that changes can be compared.
    ''' </summary>
    Public Shared Function Save(m As DL54_Medida, user As String, ip As String) As DL54_Medida
        Dim fromBD = New IdentOrmModel.DL54_Medida(m.Id, m.Categoria.Id, m.Descricao, m.Oficial, m.Ativa, m.Ordem, m.CodigoInterno, m.AnoLetivo)
        Dim original As IdentOrmModel.DL54_Medida = Nothing
        If m.Id <> 0 Then original = IdentDataConnection.FirstOrDefault(Of IdentOrmModel.DL54_Medida)(Function(x) x.Id = m.Id)
        Dim saved = IdentDataConnection.Save(fromBD, InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip))
        ' Copies the saved Id back so that a new measure returns with its generated Id.
        m.Id = saved.Id
        LogDiffs(original, fromBD, user, ip)
        Return m
    End Function

    ''' <summary>
    ''' Example: a category whose highest Ordem is 4 gives 5.
    ''' </summary>
    Public Shared Function GetNextOrdem(idCategoria As Integer) As Integer
        Return GetMaxOrdem(idCategoria) + 1
    End Function

    ''' <summary>
    ''' Deletes the measure row, then every acomodação category and acomodação row referencing it,
    ''' then logs using m's own description and year.
    ''' </summary>
    Public Shared Sub Delete(m As DL54_Medida, user As String, ip As String)
        Using db = DBFactory.OpenDbConnection
            'Apagar a Medidas
            db.DeleteByIdParam(Of IdentOrmModel.DL54_Medida)(m.Id)
            'Apagar os registos com esta medida categoria
            db.Delete(Of DL54_AcomodacaoCategoria)(Function(x) x.IdMedida = m.Id)
            'Apagar os registos com esta medida acomodacao
            db.Delete(Of DL54_Acomodacao)(Function(x) x.IdMedida = m.Id)

        End Using
        DL54_ConfigLogService.Apagada("Medidas", m.Descricao, m.AnoLetivo, user, ip)
    End Sub

    Public Shared Function IsEmUso(idMedida As Integer) As Boolean
        ' In use when any process references the measure; only if none does is
        ' DL54_AcomodacoesService consulted.
        Dim res = IdentDataConnection.Any(Of DL54_ProcessoMedidas)(Function(x) x.IdMedida = idMedida)
        If res = False Then
            res = DL54_AcomodacoesService.IsMedidaEmUso(idMedida)
        End If
        Return res
    End Function

    Public Shared Sub UpdateOrdem(medidas As List(Of DL54_Medida), user As String, ip As String)

        ' Grouping by Id keeps the first Ordem for duplicate Ids, so ToDictionary does not throw
        ' on repeated measures.
        Dim idsOrdens = medidas.GroupBy(Function(x) x.Id).ToDictionary(Function(x) x.Key, Function(z) z.First.Ordem)
        UpdateOrdem(idsOrdens, user, ip)


    End Sub

    ''' <summary>
    ''' Each entry gets its own UpdateOnly, touching only Ordem and the audit fields of that Id.
    ''' </summary>
    Private Shared Sub UpdateOrdem(idsOrdens As Dictionary(Of Integer, Integer), user As String, ip As String)
        Dim userAndIp = InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip)


        Using db = DBFactory.OpenDbConnection
            For Each k In idsOrdens
                Dim id = k.Key
                Dim ordem = k.Value
                db.UpdateOnly(New IdentOrmModel.DL54_Medida With {.Ordem = ordem, .ModifiedBy = userAndIp, .ModifiedOn = Now}, Function(x) New With {.Ordem = x.Ordem, .ModifiedBy = x.ModifiedBy, .ModifiedOn = x.ModifiedOn}, Function(z) z.Id = id)
            Next
        End Using

    End Sub

#Region "Recuperar de ANO"
    Public Shared Function GetNomeOrdemMedidasDictionary(idsMedidas As IEnumerable(Of Integer)) As Dictionary(Of Integer, DL54_MedidaNomeOrdem)
        ' Duplicate Ids collapse to their first entry, so the dictionary build cannot fail on
        ' repeats.
        Return GetNomeOrdemMedidas(idsMedidas).GroupBy(Function(x) x.Id).ToDictionary(Function(x) x.Key, Function(z) z.First)
    End Function
#End Region

#End Region


#Region "Logs"
    ''' <summary>
    ''' For an existing measure, an activation change and a rename are checked independently, so one
    ''' save can write both log entries. Changes to Ordem, category or code are not logged.
    ''' </summary>
    Friend Shared Sub LogDiffs(original As IdentOrmModel.DL54_Medida, changed As IdentOrmModel.DL54_Medida, user As String, ip As String)
        'O original é Nothing se for uma nova
        If original Is Nothing Then
            DL54_ConfigLogService.Criada("Medidas", changed.Descricao, changed.AnoLetivo, user, ip)
            Return
        End If
        'CRUD Ativar Desativar
        If original.Ativa <> changed.Ativa Then DL54_ConfigLogService.AtivadaDesativada("Medidas", changed.Ativa, changed.Descricao, changed.AnoLetivo, user, ip)
        'Alterar nome
        If Trim(original.Descricao) <> Trim(changed.Descricao) Then _
        DL54_ConfigLogService.AlteradaDePara("Medidas", original.Descricao, changed.Descricao, changed.AnoLetivo, user, ip)

    End Sub
#End Region

#Region "Recuperar de Ano"

    Friend Shared Function TemRegistosNoAno(anoLetivoFrom As Integer) As Boolean
        Return IdentDataConnection.Any(Of IdentOrmModel.DL54_Medida)(Function(x) x.AnoLetivo = anoLetivoFrom)
    End Function

    Friend Shared Function TemMedidasOficiaisNoAno(anoLetivoFrom As Integer) As Boolean
        ' Counts only official measures, unlike TemRegistosNoAno.
        Return IdentDataConnection.Any(Of IdentOrmModel.DL54_Medida)(Function(x) x.AnoLetivo = anoLetivoFrom AndAlso x.Oficial = True)
    End Function

    ''' <summary>
    ''' Copies measures from anoLetivoFrom into anoLetivoTo and saves them all in one transaction,
    ''' then logs success or failure. Target measures with the same normalised description take the
    ''' source's Ativa and Ordem; unmatched source measures become new target-year rows.
    ''' </summary>
    Friend Shared Function RecuperarDeAno(anoLetivoFrom As Integer, anoLetivoTo As Integer, user As String, ip As String) As InovarServices.ValidationResult

        Dim userAndIp = DL54_Service.BuildUserAndIp(user, ip)

        Dim medidasFrom = IdentDataConnection.Select(Of IdentOrmModel.DL54_Medida)(Function(x) x.AnoLetivo = anoLetivoFrom)
        If Not medidasFrom.Any Then Return InovarServices.ValidationResult.NotValidResult("Não existem medidas a recuperar.")

        ' Keys target measures by NormalizeString of Descricao, so descriptions differing only in
        ' what that function strips are treated as the same measure.
        Dim medidasToLookUp = IdentDataConnection.Select(Of IdentOrmModel.DL54_Medida)(Function(x) x.AnoLetivo = anoLetivoTo).ToLookup(Function(x) NormalizeString(x.Descricao))

        'Vamos criar/atualizar
        Dim toSave As New List(Of IdentOrmModel.DL54_Medida)
        For Each mToRecover In medidasFrom

            'Carregar a medida de_para se existir
            Dim mTo = medidasToLookUp(NormalizeString(mToRecover.Descricao)).FirstOrDefault
            If mTo IsNot Nothing Then
                ' Only Ativa and Ordem are copied; the target keeps its own description, category,
                ' code and Oficial flag.
                mTo.Ativa = mToRecover.Ativa
                mTo.Ordem = mToRecover.Ordem
                toSave.Add(mTo)
            Else
                ' Resetting Id and moving AnoLetivo turns the loaded source row into a new
                ' target-year row instead of an update of the source; the audit fields are cleared
                ' so the save sets them afresh.
                mToRecover.Id = 0
                mToRecover.AnoLetivo = anoLetivoTo
                mToRecover.ModifiedBy = ""
                mToRecover.ModifiedOn = Nothing
                toSave.Add(mToRecover)
            End If
        Next

        If Not toSave.Any Then Return InovarServices.ValidationResult.NotValidResult("Não foi aplicada qualquer configuração.")
        Dim res = IdentDataConnection.SaveAllWithTransaction(toSave, userAndIp)
        ' res = False is passed as the failure flag, so the log records the outcome either way.
        DL54_ConfigLogService.RecuperarAnoAnterior("Medidas", anoLetivoTo, res = False, user, ip)

        If res Then
            Return InovarServices.ValidationResult.ValidResult

        End If
        Return InovarServices.ValidationResult.NotValidResult("Não foi possível concluir a operação.")

    End Function
    ''' <summary>
    ''' Applies StripExtraBlanks, then StripAccents, then StripSpaces, and RecuperarDeAno compares
    ''' descriptions only in this form.
    ''' </summary>
    Private Shared Function NormalizeString(s As String) As String
        Return InovarMais.Core.Extensions.StringExt.StripSpaces(InovarMais.Core.Extensions.StringExt.StripAccents(InovarMais.Core.Extensions.StringExt.StripExtraBlanks(s)))
    End Function
#End Region


End Class
