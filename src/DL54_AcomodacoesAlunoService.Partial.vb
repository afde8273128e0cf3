Imports InovarDal
Imports InovarDal.IdentOrmModel

Partial Public Class DL54_AcomodacoesAlunoService

    ''' <summary>
    ''' Sub-measure id -> the id of the measure it belongs to; unknown ids are left out.
    ''' </summary>
    Friend Shared Function GetIdsMedidasByIdsAcomodacoes(ids As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        Dim lista = If(ids, Enumerable.Empty(Of Integer)).Distinct.ToList
        If Not lista.Any Then Return New Dictionary(Of Integer, Integer)
        Return IdentDataConnection.Select(Of DL54_Acomodacao)(Function(x) lista.Contains(x.Id)).ToDictionary(Function(x) x.Id, Function(x) x.IdMedida)
    End Function

End Class
