Imports InovarDal
Imports InovarDal.IdentOrmModel

Partial Public Class DL54_AcomodacoesService

    ''' <summary>
    ''' The year's active sub-measures (of idMedida, when given), plus those of idsACarregarMesmoDesativadas
    ''' (of idMedida too, when given) even when inactive.
    ''' </summary>
    Public Shared Function LoadAtivas(anoLetivo As Integer, idsACarregarMesmoDesativadas As List(Of Integer), idMedida As Integer?) As List(Of DL54_Medida)
        Dim ativas = Load(anoLetivo, True, idMedida)
        Dim ids = If(idsACarregarMesmoDesativadas, New List(Of Integer)).Except(ativas.Select(Function(x) x.Id))
        Return ativas.Concat(LoadByIds(ids).Where(Function(x) Not idMedida.HasValue OrElse x.IdMedidaParent = idMedida.Value)).ToList
    End Function

    ''' <summary>The highest Ordem of the sub-measures of that section, 0 when there is none.</summary>
    Private Shared Function GetMaxOrdem(idCategoria As Integer) As Integer
        Return IdentDataConnection.SqlScalar(Of Integer)("select coalesce(max(Ordem), 0) from DL54_Acomodacao where IdCategoria = @idCategoria", New With {idCategoria})
    End Function

    ''' <summary>True when a student has a sub-measure of that measure.</summary>
    Friend Shared Function IsMedidaEmUso(idMedida As Integer) As Boolean
        Return IdentDataConnection.SqlScalar(Of Integer)("select cast(count(*) as integer) from DL54_AcomodacaoAluno aa join DL54_Acomodacao a on a.Id = aa.IdAcomodacao where a.IdMedida = @idMedida", New With {idMedida}) > 0
    End Function

End Class
