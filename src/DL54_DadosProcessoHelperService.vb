' Gathers the records of one DL54 process into a DadosProcessoRaw holder. The overloads turn flags
' into a list of DL54_TipoQuestionario values and pass it, along with signalling and process
' flags, to the loader that takes that list. GetDadosProcessoComSubMedidas then adds the student's
' validated sub-measures and grounding records for one school year. DadosProcessoRaw can zero
' every id it holds.
Imports InovarDal.IdentDataConnection
Imports System.Data
Imports InovarDal.IdentOrmModel
Imports ServiceStack.OrmLite
Imports InovarServices
Imports DL54.DL54_Service

Partial Friend Class DL54_DadosProcessoHelperService

#Region "GetDadosProcesso"

    ''' <summary>
    ''' Este método obtém todos os dados do processo a partir de uma seleção no cliente e adiciona as sub medidas
    ''' adicionadas manualmente a partir dos questionários
    ''' </summary>
    Friend Shared Function GetDadosProcessoComSubMedidas(idProcesso As Integer, idAluno As Integer, anoLetivo As Integer, getRTP As Boolean, getPEI As Boolean, getPIT As Boolean) As DadosProcessoRaw

        ' Process data is loaded first, before the connection below is opened; the two assignments
        ' that follow replace whatever this call left in those lists.
        Dim res As DadosProcessoRaw = GetDadosProcesso(idProcesso, getRTP, getPEI, getPIT)

        ' One write connection serves both queries and is disposed when the block ends, even if a
        ' query throws.
        Using conn = DBFactory.OpenWriteConnection()

            ' Sub-measures are chosen by student and school year only, not by idProcesso.
            res.SubMedidas = DL54_Service.GetSubMedidasValidadas(conn, idAluno, anoLetivo)

            'carrega as fundamentações para estas submedidas
            res.FundamentacoesAlunoDisciplina = conn.Select(Of InovarDal.IdentOrmModel.DL54_FundamentacaoAlunoDisciplina)(Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo)

        End Using

        Return res

    End Function


    ''' <summary>
    ''' Each true flag adds its type in RTP, PEI, PIT order, so all three false gives an empty list;
    ''' signalling and process are always requested.
    ''' </summary>
    Friend Shared Function GetDadosProcesso(idProcesso As Integer, getRTP As Boolean, getPEI As Boolean, getPIT As Boolean) As DadosProcessoRaw


        Dim questionarios = New List(Of DL54_TipoQuestionario)
        If getRTP Then
            questionarios.Add(DL54_TipoQuestionario.RTP)
        End If
        If getPEI Then
            questionarios.Add(DL54_TipoQuestionario.PEI)
        End If
        If getPIT Then
            questionarios.Add(DL54_TipoQuestionario.PIT)
        End If

        Return GetDadosProcesso(idProcesso, True, True, questionarios)

    End Function


    ''' <summary>
    ''' All three questionnaire types are always requested; only signalling and process retrieval
    ''' are optional here.
    ''' </summary>
    Friend Shared Function GetDadosProcesso(idProcesso As Integer, getSinalizacao As Boolean, getProcesso As Boolean) As DadosProcessoRaw
        Dim questionarios = New List(Of DL54_TipoQuestionario) From {
            DL54_TipoQuestionario.RTP,
            DL54_TipoQuestionario.PEI,
            DL54_TipoQuestionario.PIT
        }

        Return GetDadosProcesso(idProcesso, getSinalizacao, getProcesso, questionarios)
    End Function

    ''' <summary>
    ''' The list properties start as empty lists, while Sinalizacao and Processo stay Nothing until
    ''' assigned.
    ''' </summary>
    Friend Class DadosProcessoRaw
        Public Property Sinalizacao As InovarDal.IdentOrmModel.DL54_Sinalizacao
        Public Property Processo As DL54_Processo
        Public Property Medidas As New List(Of DL54_ProcessoMedidas)
        Public Property Questionarios As New List(Of DL54_QuestionarioRespostas)
        Public Property Estagios As New List(Of InovarDal.IdentOrmModel.DL54_Estagio)
        Public Property Responsaveis As New List(Of DL54_Responsavel)
        Public Property SubMedidas As New List(Of DL54_AcomodacaoAluno)
        Public Property FundamentacoesAlunoDisciplina As New List(Of InovarDal.IdentOrmModel.DL54_FundamentacaoAlunoDisciplina)

        ''' <summary>
        ''' Sets Id to 0 on both single records and on every item of each list, skipping records
        ''' that are Nothing and lists without items; no other field is touched.
        ''' </summary>
        Public Sub ResetAllIds()
            If Sinalizacao IsNot Nothing Then Sinalizacao.Id = 0
            If Processo IsNot Nothing Then Processo.Id = 0

            If Medidas.HasItems Then Medidas.ForEach(Sub(x) x.Id = 0)
            If Questionarios.HasItems Then Questionarios.ForEach(Sub(x) x.Id = 0)
            If Responsaveis.HasItems Then Responsaveis.ForEach(Sub(x) x.Id = 0)
            If Estagios.HasItems Then Estagios.ForEach(Sub(x) x.Id = 0)
            If SubMedidas.HasItems Then SubMedidas.ForEach(Sub(x) x.Id = 0)
            If FundamentacoesAlunoDisciplina.HasItems Then FundamentacoesAlunoDisciplina.ForEach(Sub(x) x.Id = 0)
        End Sub

    End Class

#End Region


End Class
