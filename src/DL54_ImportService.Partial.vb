Imports InovarDal.IdentOrmModel
Imports InovarDal.IdentDataConnection

Partial Public Class DL54_ImportService

    ''' <summary>
    ''' Source measure id -> the target year's active measure it maps to (DL54_MedidasService.GetIdsMedidasFromTo).
    ''' </summary>
    Private Shared Function GetDicMedidas(fromAnoLetivo As Integer, toAnoLetivo As Integer) As Dictionary(Of Integer, DL54_Medida)
        Dim result As New Dictionary(Of Integer, DL54_Medida)
        Dim idsFrom = DL54_MedidasService.Load(fromAnoLetivo).Select(Function(x) x.Id).ToList
        If Not idsFrom.Any Then Return result

        Dim ativasTo = DL54_MedidasService.Load(toAnoLetivo, True).ToDictionary(Function(x) x.Id)
        For Each kv In DL54_MedidasService.GetIdsMedidasFromTo(toAnoLetivo, idsFrom)
            If ativasTo.ContainsKey(kv.Value) Then result(kv.Key) = ativasTo(kv.Value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Keeps the sub-measures of the source-year enrolment whose sub-measure maps into the target year,
    ''' re-pointed at the mapped sub-measure and at the target year's class, enrolment and application;
    ''' the justifications likewise. None when the student has no class in the target year.
    ''' </summary>
    Private Shared Sub SetSubMedidasAndFundamentacoes(dados As DL54_DadosProcessoHelperService.DadosProcessoRaw, toAnoLetivo As Integer,
                                                      turmaFrom As DL54_TurmaAluno, turmaTo As DL54_TurmaAluno,
                                                      dicSubMedidas As Dictionary(Of Integer, DL54_Acomodacao))
        If turmaTo Is Nothing OrElse turmaTo.DadosTurma Is Nothing Then
            dados.SubMedidas = New List(Of DL54_AcomodacaoAluno)
            dados.FundamentacoesAlunoDisciplina = New List(Of InovarDal.IdentOrmModel.DL54_FundamentacaoAlunoDisciplina)
            Return
        End If
        Dim idMatriculaFrom = If(turmaFrom Is Nothing, 0, turmaFrom.IdMatricula)

        dados.SubMedidas = dados.SubMedidas.Where(Function(x) (idMatriculaFrom = 0 OrElse x.IdMatricula = idMatriculaFrom) AndAlso dicSubMedidas.ContainsKey(x.IdAcomodacao)).ToList
        For Each s In dados.SubMedidas
            s.IdAcomodacao = dicSubMedidas(s.IdAcomodacao).Id
            s.AnoLetivo = toAnoLetivo
            s.IdTurma = turmaTo.DadosTurma.IdTurma
            s.IdMatricula = turmaTo.IdMatricula
            s.AplicacaoOrigem = turmaTo.DadosTurma.Aplicacao
        Next

        dados.FundamentacoesAlunoDisciplina = dados.FundamentacoesAlunoDisciplina.Where(Function(x) idMatriculaFrom = 0 OrElse x.IdMatricula = idMatriculaFrom).ToList
        For Each f In dados.FundamentacoesAlunoDisciplina
            f.AnoLetivo = toAnoLetivo
            f.IdTurma = turmaTo.DadosTurma.IdTurma
            f.IdMatricula = turmaTo.IdMatricula
            f.AplicacaoOrigem = turmaTo.DadosTurma.Aplicacao
        Next
    End Sub

End Class
