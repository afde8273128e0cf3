Imports InovarDal

Partial Public Class DL54_MedidasService

    ''' <summary>The highest Ordem of the measures of that category, 0 when there is none.</summary>
    Private Shared Function GetMaxOrdem(idCategoria As Integer) As Integer
        ' coalesce turns the NULL max of a category with no measures into 0; @idCategoria is bound
        ' from the anonymous object's member of the same name.
        Return IdentDataConnection.SqlScalar(Of Integer)("select coalesce(max(Ordem), 0) from DL54_Medida where IdCategoria = @idCategoria", New With {idCategoria})
    End Function

    Private Shared Function LoadRows(ids As IEnumerable(Of Integer)) As List(Of IdentOrmModel.DL54_Medida)
        ' Nothing or empty returns an empty list without a query; Distinct trims repeated ids
        ' before they reach the Contains filter.
        If ids Is Nothing OrElse Not ids.Any Then Return New List(Of IdentOrmModel.DL54_Medida)
        Dim lista = ids.Distinct.ToList
        Return IdentDataConnection.Select(Of IdentOrmModel.DL54_Medida)(Function(x) lista.Contains(x.Id))
    End Function

    ''' <summary>
    ''' Ids with no row are absent from the result, so it can be shorter than ids.
    ''' </summary>
    Friend Shared Function LoadByIds(ids As IEnumerable(Of Integer)) As List(Of DL54_Medida)
        Return BuildMedidas(LoadRows(ids))
    End Function

    ''' <summary>
    ''' Rows come in the order the query returns them, not in the order of ids.
    ''' </summary>
    Friend Shared Function GetNomeOrdemMedidas(ids As IEnumerable(Of Integer)) As List(Of DL54_MedidaNomeOrdem)
        Return LoadRows(ids).Select(Function(m) New DL54_MedidaNomeOrdem With {.Id = m.Id, .Descricao = m.Descricao, .Ordem = m.Ordem, .IdCategoria = m.IdCategoria}).ToList
    End Function

    ''' <summary>Measure id to its description.</summary>
    Friend Shared Function GetNomesMedidas(ids As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
        Return LoadRows(ids).ToDictionary(Function(m) m.Id, Function(m) m.Descricao)
    End Function

    ''' <summary>The categories (universal, selective, additional) that those measures belong to.</summary>
    Friend Shared Function GetTiposCategoriasByIdsMedidas(ids As IEnumerable(Of Integer)) As DL54_EstadoMedidas
        ' Distinct collapses measures that share a category: two universal measures give a single
        ' id.
        Return DL54_EstadoMedidas.FromIdsCategorias(LoadRows(ids).Select(Function(m) m.IdCategoria).Distinct.ToList)
    End Function

    Private Shared Function LoadRowsByCodigoInterno(anoLetivo As Integer, codigos As Integer()) As List(Of IdentOrmModel.DL54_Medida)
        ' Nothing becomes an empty list, whose Contains holds for no code, so no row of the year
        ' matches.
        Dim lista = If(codigos, {}).ToList
        Return IdentDataConnection.Select(Of IdentOrmModel.DL54_Medida)(Function(x) x.AnoLetivo = anoLetivo AndAlso lista.Contains(x.CodigoInterno))
    End Function

    ''' <summary>Each given internal code that the year's measures carry, to the ids of those measures.</summary>
    Friend Shared Function GetCodsInternosEMedidasAssociadas(anoLetivo As Integer, ParamArray codigos As Integer()) As Dictionary(Of Integer, List(Of Integer))
        ' Codes with no measure that year get no key; a code carried by two measures maps to both
        ' ids.
        Return LoadRowsByCodigoInterno(anoLetivo, codigos).GroupBy(Function(m) m.CodigoInterno).ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(m) m.Id).ToList)
    End Function

    Friend Shared Function LoadByCodigoInterno(anoLetivo As Integer, ParamArray codigos As Integer()) As List(Of DL54_Medida)
        Return BuildMedidas(LoadRowsByCodigoInterno(anoLetivo, codigos))
    End Function

End Class
