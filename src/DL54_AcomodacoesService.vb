' Loads, saves, orders, activates and deletes the sub-measure items (DL54_Acomodacao rows) and
' their categories (DL54_AcomodacaoCategoria rows), and copies both from one school year to
' another. Database rows are turned into DL54_Medida and DL54_Categoria objects by
' BuildAcomodacoes and ConvertToCategorias, and each write is followed by a call to
' DL54_SubMedidasLogService. Activation is linked in both directions: activating an item also
' activates its inactive category, and changing a category can push its Ativa value to all of its
' items. Year copying in RecuperarDeAno and GetDicSubMedidasFromTo matches rows by normalized
' description within the measure mapped by DL54_MedidasService.GetIdsMedidasFromTo, not by id.
Imports System.Linq.Expressions
Imports InovarDal
Imports InovarDal.IdentDataConnection
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core.Extensions
Imports InovarServices
Imports InovarServices.EnsinoBasico
Imports ServiceStack.OrmLite

Partial Public Class DL54_AcomodacoesService
#Region "Loading methods Acomodacoes"

    Public Shared Function LoadAtivas(anoLetivo As Integer, idsACarregarMesmoDesativadas As List(Of Integer)) As List(Of DL54_Medida)
        ' Delegates to the three-argument overload, passing Nothing as its last argument.
        Return LoadAtivas(anoLetivo, idsACarregarMesmoDesativadas, Nothing)
    End Function

    ''' <summary>
    ''' A Nothing value for ativas or idMedida leaves that filter out. For example, (2023, Nothing,
    ''' Nothing) returns every item of 2023 whether active or not.
    ''' </summary>
    Public Shared Function Load(anoLetivo As Integer, ativas As Boolean?, idMedida As Integer?) As List(Of DL54_Medida)
        Using db = DBFactory.OpenDbConnection()
            Dim expr = db.CreateExpression(Of DL54_Acomodacao)().Select()
            ' The conditions below are added to this same expression by And calls whose return
            ' values are discarded, so they all end up in the query run by db.Select(expr2).
            Dim expr2 = expr.Where(Function(x) x.AnoLetivo = anoLetivo)

            If idMedida.HasValue Then
                expr2.And(Function(x) x.IdMedida = idMedida.Value)
            End If

            If ativas.HasValue Then
                expr2.And(Function(x) x.Ativa = ativas.Value)
            End If

            Dim accs = db.Select(expr2)

            ' Items whose category is not found are dropped in BuildAcomodacoes, so the result can
            ' be shorter than accs.
            Return BuildAcomodacoes(db, accs)
        End Using
    End Function

    Public Shared Function LoadByIds(ids As IEnumerable(Of Integer)) As List(Of DL54_Medida)
        ' A null or empty id list returns an empty list without opening a connection.
        If ids Is Nothing OrElse Not ids.Any Then Return New List(Of DL54_Medida)()

        Using db As IDbConnection = DBFactory.OpenDbConnection()

            Dim accs = db.GetByIds(Of DL54_Acomodacao)(ids)

            Return BuildAcomodacoes(db, accs)

        End Using
    End Function

    ''' <summary>
    ''' Fetches every needed category in one call, using the distinct category ids of the rows. Two
    ''' items in category 5 and one in category 7 give a single lookup for ids {5, 7}, not three.
    ''' </summary>
    Private Shared Function BuildAcomodacoes(db As IDbConnection, ac As List(Of DL54_Acomodacao)) As List(Of DL54_Medida)
        Dim toReturn As New List(Of DL54_Medida)
        If ac Is Nothing OrElse Not ac.Any Then Return toReturn
        Dim cat = LoadCategoriasByIds(db, (From a In ac Select a.IdCategoria Distinct))
        ' A lookup rather than a dictionary, so a repeated category id cannot throw. Looking up a
        ' missing key gives an empty sequence, which makes FirstOrDefault return Nothing.
        Dim dicCat = cat.ToLookup(Function(x) x.Id)
        Dim categoria As DL54_Categoria
        For Each x In ac
            categoria = dicCat(x.IdCategoria).FirstOrDefault()
            If categoria Is Nothing Then
                Continue For
            End If
            ' The seventh constructor argument is always the literal 0 here. The row's IdMedida
            ' and DisponivelDocentes go into the last two arguments.
            Dim medida As New DL54_Medida(x.Id, x.Descricao, categoria, x.Oficial, x.Ativa, x.Ordem, 0, x.AnoLetivo, x.IdMedida, x.DisponivelDocentes)
            toReturn.Add(medida)
        Next

        Return toReturn
    End Function

#End Region

#Region "Save update delete Medida"
    ''' <summary>
    ''' Writes only Ativa and the audit columns of the item, then logs the change.
    ''' </summary>
    Public Shared Sub AtivarDesactivar(acomodacao As DL54_Medida, user As String, ip As String)

        ' Joins user and ip into the audit string that is stored in ModifiedBy. The 250 is passed
        ' to BuildBySubSonic unchanged.
        Dim userAndIP As String = UtilService.BuildBySubSonic(user, ip, 250)

        Using db = DBFactory.OpenDbConnection()

            db.UpdateOnly(New DL54_Acomodacao() With {.Ativa = acomodacao.Ativa,
                                                        .ModifiedBy = userAndIP, .ModifiedOn = Now},
                    Function(x) New With {x.Ativa, x.ModifiedBy, x.ModifiedOn},
                         Function(z) z.Id = acomodacao.Id)

            DL54_SubMedidasLogService.LogAtivadaDesativada(acomodacao, user, ip)

            ' Only runs when an item is being activated. Deactivating an item never touches its
            ' category.
            If acomodacao.Ativa = True AndAlso acomodacao.Categoria.Ativa = False Then
                'Já que está a ser ativada uma Acomodacao e o seu ciclo está desativado , então ativamos logo esse ciclo também
                acomodacao.Categoria.Ativa = True
                ' Reuses the open connection. Passing False updates the category alone, so its
                ' other items keep their own Ativa values. The caller's Categoria object is also
                ' set to active by the line above.
                AtivarDesactivarCategoria(db, acomodacao.Categoria, False, user, ip, userAndIP)
            End If
        End Using


    End Sub
    ''' <summary>
    ''' Same pattern as AtivarDesactivar, but for the DisponivelDocentes flag. It goes through
    ''' IdentDataConnection instead of a locally opened connection and does not cascade to the
    ''' category.
    ''' </summary>
    Public Shared Sub AtivarDesactivarDisponivelDocentes(acomodacao As DL54_Medida, user As String, ip As String)
        Dim userAndIP As String = UtilService.BuildBySubSonic(user, ip, 250)

        IdentDataConnection.UpdateOnly(New DL54_Acomodacao() With {.DisponivelDocentes = acomodacao.DisponivelDocentes,
                                                        .ModifiedBy = userAndIP, .ModifiedOn = Now},
                Function(x) New With {x.DisponivelDocentes, x.ModifiedBy, x.ModifiedOn},
                     Function(z) z.Id = acomodacao.Id)

        DL54_SubMedidasLogService.LogAtivadaDesativadaDocentes(acomodacao, user, ip)

    End Sub

    Public Shared Function Save(m As DL54_Medida, user As String, ip As String) As DL54_Medida
        ' IdMedidaParent of the DL54_Medida object is stored as the row's measure id.
        Dim acc As New DL54_Acomodacao(m.Id, m.Categoria.Id, m.Descricao, m.Oficial, m.Ativa, m.Ordem, m.AnoLetivo, m.IdMedidaParent, m.DisponivelDocentes)


        ' Criar o log de alterações
        DL54_SubMedidasLogService.LogDiffs(m, user, ip)

        Dim p = IdentDataConnection.Save(acc, UtilService.BuildBySubSonic(user, ip, 250))
        ' Copies the id of the returned entity back into m, so the caller sees the id given to a
        ' newly inserted item.
        m.Id = p.Id
        Return m
    End Function

    Public Shared Function GetNextOrdem(idCategoria As Integer) As Integer
        ' Produces the next free position for a new item, for example a current maximum of 4 gives
        ' 5.
        Return GetMaxOrdem(idCategoria) + 1
    End Function

    Public Shared Sub Delete(m As DL54_Medida, user As String, ip As String)

        ' Deletes without checking IsEmUso first, so callers decide whether usage blocks deletion.
        IdentDataConnection.DeleteByIdParam(Of DL54_Acomodacao)(m.Id)
        ' Criar o log de alterações
        DL54_SubMedidasLogService.LogApagada(m, user, ip)
    End Sub

    Public Shared Function IsEmUso(idAcomodacao As Integer) As Boolean

        ' True as soon as any student link row references the item.
        Return IdentDataConnection.Any(Of DL54_AcomodacaoAluno)(Function(x) x.IdAcomodacao = idAcomodacao)

    End Function
#End Region

    Public Shared Sub UpdateOrdem(toUpdate As List(Of DL54_Medida), user As String, ip As String)
        ' Duplicate ids collapse to the Ordem of their first occurrence. For example, (Id 3, Ordem
        ' 1) followed by (Id 3, Ordem 4) gives {3 → 1}.
        Dim idsOrdens = toUpdate.GroupBy(Function(x) x.Id) _
                                      .ToDictionary(Function(x) x.Key, Function(x) x.First().Ordem)
        UpdateOrdem(idsOrdens, user, ip)
    End Sub

    ''' <summary>
    ''' Sends one UpdateOnly per entry on one connection, with no transaction. An exception partway
    ''' through leaves the earlier orders already written.
    ''' </summary>
    Private Shared Sub UpdateOrdem(idsOrdens As Dictionary(Of Integer, Integer), user As String, ip As String)

        Dim userAndIP As String = UtilService.BuildBySubSonic(user, ip, 250)

        Using db = DBFactory.OpenDbConnection()
            'AJustado para lista entretanto
            For Each x In idsOrdens

                ' The key is copied to a local so the predicate expression compares Id with a
                ' plain integer value.
                Dim currentId As Integer = x.Key

                db.UpdateOnly(New DL54_Acomodacao() With {.Ordem = x.Value, .ModifiedBy = userAndIP, .ModifiedOn = Now},
                    Function(t) New With {t.Ordem, t.ModifiedBy, t.ModifiedOn},
                          Function(z) z.Id = currentId)
            Next
        End Using
    End Sub


#Region "Load/save submedidas categorias"

    Public Shared Function LoadCategorias(anoLetivo As Integer, idMedida As Integer) As List(Of DL54_Categoria)
        ' Returns every category of the given year and measure, active or not. The overload below
        ' adds an Ativa filter.
        Dim categorias As List(Of DL54_AcomodacaoCategoria) = IdentDataConnection.Select(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivo AndAlso x.IdMedida = idMedida)

        Return ConvertToCategorias(categorias)

    End Function

    Public Shared Function LoadCategorias(anoLetivo As Integer, idMedida As Integer, ativas As Boolean) As List(Of DL54_Categoria)
        Dim cate As List(Of DL54_AcomodacaoCategoria) = IdentDataConnection.Select(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivo _
                                    AndAlso x.IdMedida = idMedida _
                                    AndAlso x.Ativa = ativas)

        Return ConvertToCategorias(cate)

    End Function

#Region "DB Read"
    ''' <summary>
    ''' The db argument is not used for the fetch, which goes through IdentDataConnection. A null or
    ''' empty id list short-circuits to an empty list.
    ''' </summary>
    Private Shared Function LoadCategoriasByIds(db As IDbConnection, ids As IEnumerable(Of Integer)) As List(Of DL54_Categoria)
        If ids Is Nothing OrElse Not ids.Any Then Return New List(Of DL54_Categoria)()
        Dim catS As List(Of DL54_AcomodacaoCategoria) = IdentDataConnection.GetByIDs(Of DL54_AcomodacaoCategoria)(ids)

        Return ConvertToCategorias(catS)
    End Function

    Private Shared Function ConvertToCategoria(fromBD As DL54_AcomodacaoCategoria) As DL54_Categoria
        Return New DL54_Categoria(fromBD.Id, fromBD.Descricao, fromBD.Oficial, fromBD.Ativa, fromBD.Ordem, fromBD.AnoLetivo, fromBD.IdMedida)
    End Function

    Private Shared Function ConvertToCategorias(fromBD As IEnumerable(Of DL54_AcomodacaoCategoria)) As List(Of DL54_Categoria)

        ' Keeps the source order. An empty input gives an empty list.
        Return (From c In fromBD Select ConvertToCategoria(c)).ToList()

    End Function

#End Region

    ''' <summary>
    ''' saveLog lets a caller skip the diff log.
    ''' </summary>
    Public Shared Function SaveCategoria(s As DL54_Categoria, user As String, ip As String, Optional saveLog As Boolean = True) As DL54_Categoria
        Dim dbItem As New DL54_AcomodacaoCategoria(s.Id, s.Descricao, s.Oficial, s.Ativa, s.Ordem, s.AnoLetivo, s.IdMedidaParent)
        ' Criar o log de alterações
        If (saveLog) Then
            DL54_SubMedidasLogService.LogCategoriaDiffs(s, user, ip)
        End If
        IdentDataConnection.Save(dbItem, UtilService.BuildBySubSonic(user, ip, 250))
        ' Unlike Save, this reads the id back from the saved dbItem rather than from a returned
        ' object.
        s.Id = dbItem.Id
        Return s
    End Function

    'Com db passado para ser aberta apenas uma ligação
    Private Shared Sub AtivarDesactivarCategoria(db As IDbConnection, categ As DL54_Categoria,
                                                 replicarNasAcomodacoes As Boolean, user As String, ip As String, userAndIP As String)


        ' The category row is always updated. Its items are updated only when
        ' replicarNasAcomodacoes is set, and then every item with this IdCategoria gets the
        ' category's Ativa value.
        db.UpdateOnly(New DL54_AcomodacaoCategoria() With {.Ativa = categ.Ativa,
                                                                    .ModifiedBy = userAndIP, .ModifiedOn = Now},
                        Function(x) New With {x.Ativa, x.ModifiedBy, x.ModifiedOn},
                        Function(z) z.Id = categ.Id)
        If (replicarNasAcomodacoes) Then
            db.UpdateOnly(New DL54_Acomodacao() With {.Ativa = categ.Ativa,
                                                            .ModifiedBy = userAndIP, .ModifiedOn = Now},
                        Function(x) New With {x.Ativa, x.ModifiedBy, x.ModifiedOn},
                        Function(z) z.IdCategoria = categ.Id)
        End If

        ' Logged once for the category, even when its items were changed too. No separate log
        ' entry is made per item.
        DL54_SubMedidasLogService.LogCategoriaAtivadaDesativada(categ, user, ip)
    End Sub

    Public Shared Sub AtivarDesactivarCategoria(s As DL54_Categoria, replicarNasAcomodacoes As Boolean, user As String, ip As String)
        Using db = DBFactory.OpenDbConnection()
            ' Opens its own connection and builds the audit string here, for callers that hold
            ' neither. AtivarDesactivar calls the private overload directly.
            AtivarDesactivarCategoria(db, s, replicarNasAcomodacoes, user, ip, UtilService.BuildBySubSonic(user, ip, 250))
        End Using
    End Sub

    ''' <summary>
    ''' Same per-id update loop as UpdateOrdem, applied to category rows.
    ''' </summary>
    Private Shared Sub UpdateOrdemCategorias(idsOrdens As Dictionary(Of Integer, Integer), user As String, ip As String)

        Dim userAndIP As String = UtilService.BuildBySubSonic(user, ip, 250)

        Using db = DBFactory.OpenDbConnection()
            'AJustado para lista entretanto
            For Each x In idsOrdens
                Dim currentId As Integer = x.Key

                db.UpdateOnly(New DL54_AcomodacaoCategoria() With {.Ordem = x.Value, .ModifiedBy = userAndIP, .ModifiedOn = Now},
                    Function(t) New With {t.Ordem, t.ModifiedBy, t.ModifiedOn},
                          Function(z) z.Id = currentId)
            Next
        End Using
    End Sub

    Public Shared Sub UpdateOrdemCategorias(categs As List(Of DL54_Categoria), user As String, ip As String)
        ' Duplicate category ids keep the Ordem of their first occurrence, as in UpdateOrdem.
        Dim idsOrdens = categs.GroupBy(Function(x) x.Id) _
                                      .ToDictionary(Function(x) x.Key, Function(x) x.First().Ordem)
        UpdateOrdemCategorias(idsOrdens, user, ip)
    End Sub

    Public Shared Function DeleteCategoria(m As DL54_Categoria, deleteAcomodacoesAssociadas As Boolean, user As String, ip As String) As Boolean

        ' Both deletes share one transaction, so the category and its items are removed together
        ' or not at all.
        Using db = DBFactory.OpenDbConnection(), t = db.OpenTransaction()
            Try
                db.DeleteByIdParam(Of DL54_AcomodacaoCategoria)(m.Id)
                If deleteAcomodacoesAssociadas Then
                    ' Without this flag the category's items stay in the table, still carrying the
                    ' deleted category's id.
                    db.Delete(Of DL54_Acomodacao)(Function(x) x.IdCategoria = m.Id)
                End If
                t.Commit()

                ' The log entry is written only after the commit succeeds.
                DL54_SubMedidasLogService.LogCategoriaApagada(m, user, ip)
                Return True
            Catch
                t.Rollback()
                Return False
            End Try
        End Using

    End Function

#End Region

    'True se tem registo das duas medidas ou seja se foi alguma vez gerado
    'E depois verificamos se ja e oficial
    Friend Shared Function TemRegistosNoAno(anoLetivoFrom As Integer) As Boolean
        ' Checks category rows only, so a year with items but no categories counts as empty.
        Return IdentDataConnection.Any(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivoFrom)
    End Function

    Friend Shared Function TemSubMedidasOficiaisNoAno(anoLetivoFrom As Integer) As Boolean
        ' True if at least one category of that year is marked Oficial.
        Return IdentDataConnection.Any(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivoFrom AndAlso x.Oficial = True)
    End Function

    ''' <summary>
    ''' For each source-year category whose measure maps to the target year, either updates a target
    ''' category that matches by description or inserts a copy. Its items are then updated or copied
    ''' the same way. All writes share one transaction.
    ''' </summary>
    Friend Shared Function RecuperarDeAno(anoLetivoFrom As Integer, anoLetivoTo As Integer, user As String, ip As String) As ValidationResult
        Dim userAndIp As String = DL54_Service.BuildUserAndIp(user, ip)

        ' If this query finds nothing, the method returns before opening a connection or writing
        ' anything.
        Dim cis As List(Of DL54_AcomodacaoCategoria) = IdentDataConnection.Select(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivoFrom)


        If Not cis.Any Then
            Return ValidationResult.NotValidResult("Não existem sub-medidas a recuperar.")
        End If

        ' Maps each source measure id to its target-year id. Categories whose measure is absent
        ' from the map are skipped in the loop below.
        Dim matchesIdsMedidasOriginalNovo = DL54_MedidasService.GetIdsMedidasFromTo(anoLetivoTo, cis.Select(Function(x) x.IdMedida))

        Using db = DBFactory.OpenDbConnection()
            Dim currentAcomodacaos = db.Select(Of DL54_Acomodacao)(Function(x) x.AnoLetivo = anoLetivoFrom)
            ' Groups the source-year items by their category id so each category can reach its own
            ' items.
            Dim currentAcomodacoesNaoAgrup = currentAcomodacaos.ToLookup(Function(x) x.IdCategoria)

            'Dictionary dos exitentes
            Dim existents = db.Select(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivoTo)
            ' Target-year categories are matched by normalized description within the mapped measure,
            ' not by id, because copied rows get new ids. If two share both, the first one wins.
            Dim dicACategs = existents.ToLookup(Function(x) NormalizeString(x.Descricao))

            Dim existentsAcom = db.Select(Of DL54_Acomodacao)(Function(x) x.AnoLetivo = anoLetivoTo)

            ' Target-year items grouped by category id. This is used once a target category has
            ' been matched.
            Dim dicAcom = existentsAcom.ToLookup(Function(x) x.IdCategoria)


            Using t = db.OpenTransaction()
                Try
                    For Each newOrm In cis
                        ' Read while newOrm.Id still holds the source id. Further down, the same
                        ' Id is set to 0 before the insert, after which this lookup would no
                        ' longer find the category's items.
                        Dim currentAcoms = currentAcomodacoesNaoAgrup(newOrm.Id)
                        If Not matchesIdsMedidasOriginalNovo.ContainsKey(newOrm.IdMedida) Then
                            'Se não existir a dimensao nao passa
                            Continue For
                        End If
                        Dim idMedidaNext = matchesIdsMedidasOriginalNovo(newOrm.IdMedida)

                        'Como está pode não existir 
                        Dim existent As DL54_AcomodacaoCategoria = dicACategs(NormalizeString(newOrm.Descricao)).FirstOrDefault(Function(x) x.IdMedida = idMedidaNext)
                        'Com base no antigo sempre iremos assumir quando existe novo levamos como Default

                        If existent IsNot Nothing Then
                            ' Only Ativa and Ordem are carried over to an existing target
                            ' category. Its description and other fields stay as they are.
                            existent.Ativa = newOrm.Ativa

                            existent.Ordem = newOrm.Ordem

                            db.Save(existent, userAndIp)

                            ' Target items of the matched category, keyed by normalized
                            ' description. When two items share a key, the first one is used.
                            Dim dicAcomExistentes = dicAcom(existent.Id).ToLookup(Function(x) NormalizeString(x.Descricao))

                            For Each subIt In currentAcoms
                                Dim matchId = dicAcomExistentes(NormalizeString(subIt.Descricao)).FirstOrDefault()
                                If matchId IsNot Nothing Then
                                    matchId.Ativa = subIt.Ativa

                                    matchId.Ordem = subIt.Ordem
                                    matchId.DisponivelDocentes = subIt.DisponivelDocentes
                                    ' The matched item is moved to the mapped measure, together
                                    ' with the copied flags and order.
                                    matchId.IdMedida = idMedidaNext


                                    db.Save(matchId, userAndIp)
                                Else

                                    ' An item with no match in the target category is inserted as
                                    ' a copy under the existing category. The steps below re-point
                                    ' it and reset its id, year and audit fields.
                                    subIt.IdCategoria = existent.Id
                                    subIt.IdMedida = idMedidaNext
                                    subIt.Id = 0      'Algum descartavel
                                    subIt.AnoLetivo = anoLetivoTo   'Se estamos a criar nesta altura 
                                    subIt.ModifiedBy = ""
                                    subIt.ModifiedOn = Nothing
                                    db.Save(subIt, userAndIp)
                                End If
                            Next
                            ' Skips the insert branch below, which is meant only for categories
                            ' with no match in the target year.
                            Continue For
                        End If
                        ' The source-year category object is reused as the new row. Its Id is
                        ' reset for the save, and newOrm.Id is read afterwards in the loop as the
                        ' copy's id.
                        newOrm.Id = 0
                        newOrm.AnoLetivo = anoLetivoTo   'Se estamos a criar nesta altura 
                        newOrm.ModifiedBy = ""
                        newOrm.ModifiedOn = Nothing

                        newOrm.IdMedida = idMedidaNext
                        db.Save(newOrm, userAndIp)
                        For Each currentAcom In currentAcoms
                            ' Relies on db.Save having put the new category's id into newOrm.Id.
                            currentAcom.IdCategoria = newOrm.Id

                            currentAcom.Id = 0     'Algum descartavel
                            currentAcom.AnoLetivo = anoLetivoTo 'Se estamos a criar nesta altura 
                            currentAcom.ModifiedBy = ""
                            currentAcom.ModifiedOn = Nothing
                            currentAcom.IdMedida = idMedidaNext
                            db.Save(currentAcom, userAndIp)
                        Next

                    Next
                    ' Committed only after every category and item has been handled, so a failure
                    ' leaves the target year unchanged.
                    t.Commit()

                    ' The False flag marks the copy as successful in the configuration log. The
                    ' catch block below logs the same event with True.
                    DL54_ConfigLogService.RecuperarAnoAnterior("Sub-medidas", anoLetivoTo, False, user, ip)

                    Return ValidationResult.ValidResult()

                Catch ex As Exception
                    ' Any exception undoes all copied rows and returns a generic validation
                    ' message. The source-year objects changed in memory are not restored.
                    t.Rollback()

                    DL54_ConfigLogService.RecuperarAnoAnterior("Sub-medidas", anoLetivoTo, True, user, ip)

                    Return ValidationResult.NotValidResult("Não foi possível concluir a operação.")
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Every description match in this class compares the key produced by these chained extensions.
    ''' </summary>
    Private Shared Function NormalizeString(s As String) As String

        Return s.StripExtraBlanks().StripAccents().StripSpaces()
    End Function

    ''' <summary>
    ''' Maps each source-year item id to the target-year item with the same normalized description,
    ''' inside the category that matches by description under the mapped measure. Source items with
    ''' no such match are left out of the dictionary.
    ''' </summary>
    Friend Shared Function GetDicSubMedidasFromTo(anoLetivoFrom As Integer, anoLetivoTo As Integer) As Dictionary(Of Integer, DL54_Acomodacao)
        Dim current = IdentDataConnection.Select(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivoFrom)
        Dim dicAcomodacao As New Dictionary(Of Integer, DL54_Acomodacao)
        ' With no source-year categories, the result is an empty dictionary and no connection is
        ' opened.
        If Not current.Any Then Return dicAcomodacao

        Dim matchesIdsMedidasOriginalNovo = DL54_MedidasService.GetIdsMedidasFromTo(anoLetivoTo, current.Select(Function(x) x.IdMedida))

        Dim currentlookupcategsold As ILookup(Of Integer, DL54_Acomodacao)
        Dim currentlookupcategsNew As ILookup(Of Integer, DL54_Acomodacao)
        Dim dicAll As ILookup(Of Integer, DL54_AcomodacaoCategoria)

        Using db = DBFactory.OpenDbConnection()
            currentlookupcategsold = db.Select(Of DL54_Acomodacao)(Function(x) x.AnoLetivo = anoLetivoFrom).ToLookup(Function(x) x.IdCategoria)
            ' Target-year categories grouped by measure, so matching is limited to the measure
            ' each source measure maps to.
            dicAll = db.Select(Of DL54_AcomodacaoCategoria)(Function(x) x.AnoLetivo = anoLetivoTo).ToLookup(Function(x) x.IdMedida)
            currentlookupcategsNew = db.Select(Of DL54_Acomodacao)(Function(x) x.AnoLetivo = anoLetivoTo).ToLookup(Function(x) x.IdCategoria)
        End Using

        'Para cada submedida com a sua medida correspondentes se existir e dos dois anos
        If currentlookupcategsold Is Nothing Then Return dicAcomodacao
        If dicAll Is Nothing Then Return dicAcomodacao
        If currentlookupcategsNew Is Nothing Then Return dicAcomodacao

        ' Works one source measure at a time, so that each group is compared only with the target
        ' categories of its mapped measure.
        For Each item In current.GroupBy(Function(x) x.IdMedida)
            'Só se a medida correspondente existir para o outro ano
            'Levamos as alterações respetivas
            If Not matchesIdsMedidasOriginalNovo.ContainsKey(item.Key) Then Continue For

            Dim idMedidaOnNewYear As Integer = matchesIdsMedidasOriginalNovo(item.Key)
            ' Target categories of that measure keyed by normalized description. When two share a
            ' key, the first one wins.
            Dim currentlookupcategs = dicAll(idMedidaOnNewYear).ToLookup(Function(x) NormalizeString(x.Descricao))
            For Each toCopy In item    'Todas as submedidas correspondentes no ano dado e seletas submedidas
                Dim existing = currentlookupcategs(NormalizeString(toCopy.Descricao)).FirstOrDefault()
                If existing IsNot Nothing Then
                    ' Target items of the matched category, keyed by normalized description for
                    ' the inner comparison.
                    Dim currentlookupacoms As ILookup(Of String, DL54_Acomodacao) = currentlookupcategsNew(existing.Id).ToLookup(Function(x) NormalizeString(x.Descricao))
                    'Como está pode não existir 
                    For Each ac In currentlookupcategsold(toCopy.Id)
                        ' When two target items share a description, the first one is the match. A
                        ' later source item that matches the same target item simply adds another
                        ' key pointing at it.
                        Dim matchId = (currentlookupacoms(NormalizeString(ac.Descricao))).FirstOrDefault()

                        If (matchId IsNot Nothing) Then
                            'Existe e actualiza
                            dicAcomodacao(ac.Id) = matchId
                        End If
                    Next
                End If
            Next
        Next

        ' Only reads the database. Callers receive the pairs and apply them.
        Return dicAcomodacao
    End Function

End Class
