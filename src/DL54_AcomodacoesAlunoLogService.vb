' Reads and writes audit rows that record accommodations being marked or unmarked for a student.
' GetLogs queries DL54_AcomodacaoAlunoLog rows by application and enrolment, optionally narrowed
' to one discipline, group and discipline type, and turns them into DL54_Log entries whose action
' text comes from the Deleted flag. SaveLogs builds rows through the matching BuildLogs overload
' and inserts them with one Insert call. Both BuildLogs overloads fetch measure names once for the
' distinct parent measure ids, then label each row with a path made of measure, category and
' accommodation description.
Imports InovarDal
Imports InovarDal.IdentOrmModel
Imports InovarServices.EnsinoBasico

Public Class DL54_AcomodacoesAlunoLogService

    ''' <summary>
    ''' Returns logs from every discipline of the enrolment, so each entry is labelled with its
    ''' discipline name.
    ''' </summary>
    Public Shared Function GetLogs(app As Integer, idMatricula As Integer) As List(Of DL54_Log)
        Dim l = IdentDataConnection.Select(Of DL54_AcomodacaoAlunoLog)(Function(x) x.AplicacaoOrigem = app AndAlso x.IdMatricula = idMatricula)
        Return ConvertToDTOComDisciplina(app, l)
    End Function

    ''' <summary>
    ''' The filter already fixes the discipline, so entries are converted without a discipline name
    ''' or group.
    ''' </summary>
    Public Shared Function GetLogs(app As Integer, idMatricula As Integer, idDiscip As Integer, idGrupo As Integer, idTipoD As Integer) As List(Of DL54_Log)
        Dim l = IdentDataConnection.Select(Of DL54_AcomodacaoAlunoLog)(Function(x) x.AplicacaoOrigem = app AndAlso x.IdMatricula = idMatricula AndAlso x.IdDisciplina = idDiscip AndAlso x.IdGrupo = idGrupo AndAlso x.IdTipoDisciplina = idTipoD)
        Return ConvertToDTO(l)
    End Function

    Private Shared Function ConvertToDTOComDisciplina(app As Integer, source As IEnumerable(Of DL54_AcomodacaoAlunoLog)) As List(Of DL54_Log)
        Dim r = New List(Of DL54_Log)
        If source Is Nothing OrElse Not source.Any() Then Return r

        ' Names are fetched once for the distinct discipline ids rather than once per row.
        Dim listaIds = source.Select(Function(x) x.IdDisciplina).Distinct
        Dim dictDisciplinas = DL54_Service_PorAplicacao.HashNomeESiglaDisciplinas(app, listaIds)

        For Each l In source
            Dim descrDisciplina = ""
            Dim grupoReduzido = ""
            ' A discipline missing from the dictionary still yields an entry, with empty
            ' discipline text and group.
            If dictDisciplinas.ContainsKey(l.IdDisciplina) Then
                Dim tuple = dictDisciplinas(l.IdDisciplina)
                descrDisciplina = tuple.Item1
                grupoReduzido = tuple.Item2
                ' The group/option text is appended to the discipline name only for the INTERNET
                ' application.
                If app = InovarMais.Core.Shared.AppItem.INTERNET Then descrDisciplina &= UtilService.ConstroiGrupoOpcaoDisciplinar(l.IdGrupo, False)
            End If

            r.Add(New DL54_Log(descrDisciplina, GetTextoAcao(l.Deleted), l.Descricao, l.Data, l.User) With {.GrupoReduzido = grupoReduzido})
        Next

        Return r
    End Function

    Private Shared Function ConvertToDTO(source As IEnumerable(Of DL54_AcomodacaoAlunoLog)) As List(Of DL54_Log)
        Return source.Select(Function(l) New DL54_Log(GetTextoAcao(l.Deleted), l.Descricao, l.Data, l.User)).ToList()
    End Function

    Private Shared Function GetTextoAcao(deleted As Boolean) As String
        ' Deleted rows read "Desmarcada" and all others read "Marcada".
        Return If(deleted, "Desmarcada", "Marcada")
    End Function

#Region "Save Logs"
    Friend Shared Sub SaveLogs(dados As DadosAlunoDisciplina, toLog As IEnumerable(Of DL54_AlunoAcomodacoes), userAndIp As String)
        Dim logs = BuildLogs(dados, toLog, userAndIp)

        ' Every row is built before Insert runs, so an exception while building inserts nothing.
        IdentDataConnection.Insert(logs.ToArray)
    End Sub


    Friend Shared Sub SaveLogs(toLog As IEnumerable(Of DL54_SubMedidasAlunoDisciplina), userAndIp As String)
        Dim logs = BuildLogs(toLog, userAndIp)

        IdentDataConnection.Insert(logs.ToArray)
    End Sub

    Friend Shared Function BuildLogs(toLog As IEnumerable(Of DL54_SubMedidasAlunoDisciplina), userAndIp As String) As List(Of DL54_AcomodacaoAlunoLog)
        Dim logs = New List(Of DL54_AcomodacaoAlunoLog)
        ' Null or empty input returns an empty list before the measure lookup runs.
        If toLog Is Nothing OrElse Not toLog.Any() Then Return logs

        'Vem a Sub aqui, sorry
        Dim dictNomeOrdemMedidas = DL54_MedidasService.GetNomeOrdemMedidasDictionary(toLog.Select(Function(x) x.Acomodacao.IdMedidaParent).Distinct)

        ' Grouping by parent measure lets the measure name be formatted once per group.
        For Each Grupo In toLog.GroupBy(Function(x) x.Acomodacao.IdMedidaParent)
            Dim idMedidaParent = Grupo.Key
            Dim nomeMedida As String = ""
            ' An unknown parent measure leaves nomeMedida empty, so the path then starts with the
            ' section or " - ".
            If dictNomeOrdemMedidas.ContainsKey(idMedidaParent) Then
                Dim t = dictNomeOrdemMedidas(idMedidaParent)
                nomeMedida = String.Format("Medida {0} - {1}", DL54_Medida_Categoria.FromID(t.IdCategoria).Descricao, t.Descricao)
            End If

            For Each s In Grupo
                ' A blank category description is dropped to avoid an empty segment; measure text
                ' "Medida A - X", category "S" and accommodation "Y" give "Medida A - X - S - Y".
                Dim secao = If(String.IsNullOrWhiteSpace(s.Acomodacao.Categoria.Descricao), "", " - " & s.Acomodacao.Categoria.Descricao)
                Dim caminhoAcomodacao = nomeMedida & secao & " - " & s.Acomodacao.Descricao

                ' One sub-measure can apply to several student-discipline records, so one row is
                ' written per record, taking year, application, class, student, enrolment and
                ' discipline from that record.
                For Each subMedidaAluno In s.AcomodacoesAlunosDisciplinas
                    Dim log As New DL54_AcomodacaoAlunoLog(subMedidaAluno.DadosAlunoDisciplina.AnoLetivo, subMedidaAluno.DadosAlunoDisciplina.AplicacaoOrigem,
                                           subMedidaAluno.DadosAlunoDisciplina.IdTurma, subMedidaAluno.DadosAlunoDisciplina.IdAluno, subMedidaAluno.DadosAlunoDisciplina.IdMatricula,
                                           subMedidaAluno.DadosAlunoDisciplina.Disciplina.Id, subMedidaAluno.DadosAlunoDisciplina.Disciplina.IdGrupo,
                                           subMedidaAluno.DadosAlunoDisciplina.Disciplina.IdTipo, caminhoAcomodacao, subMedidaAluno.Deleted, userAndIp)
                    logs.Add(log)
                Next
            Next
        Next

        Return logs
    End Function

 
    ''' <summary>
    ''' Unlike the other overload, every row takes its student and discipline data from the single
    ''' dados argument.
    ''' </summary>
    Friend Shared Function BuildLogs(dados As DadosAlunoDisciplina, toLog As IEnumerable(Of DL54_AlunoAcomodacoes), userAndIp As String) As List(Of DL54_AcomodacaoAlunoLog)
        Dim logs = New List(Of DL54_AcomodacaoAlunoLog)
        If toLog Is Nothing OrElse Not toLog.Any() Then Return logs

        Dim dictNomeOrdemMedidas = DL54_MedidasService.GetNomeOrdemMedidasDictionary(toLog.Select(Function(x) x.Acomodacao.IdMedidaParent).Distinct)

        For Each Grupo In toLog.GroupBy(Function(x) x.Acomodacao.IdMedidaParent)
            ' This equals Grupo.Key, since the groups are keyed on the same value.
            Dim idMedidaParent = Grupo.First.Acomodacao.IdMedidaParent
            Dim nomeMedida As String = ""
            If dictNomeOrdemMedidas.ContainsKey(idMedidaParent) Then
                Dim t = dictNomeOrdemMedidas(idMedidaParent)
                nomeMedida = String.Format("Medida {0} - {1}", DL54_Medida_Categoria.FromID(t.IdCategoria).Descricao, t.Descricao)
            End If

            ' Sorting before grouping puts categories in Ordem order, because GroupBy keeps the
            ' order in which keys first appear.
            For Each s In Grupo.OrderBy(Function(a) a.Acomodacao.Categoria.Ordem).GroupBy(Function(a) a.Acomodacao.Categoria.Id)
                Dim categoria As DL54_Categoria = s.First.Acomodacao.Categoria
                Dim secao = If(String.IsNullOrWhiteSpace(categoria.Descricao), "", " - " & categoria.Descricao)
                ' A non-blank section gains ":" and a line break, so the path reads "Medida ... -
                ' S:" with " - Y" on the next line.
                If Not String.IsNullOrWhiteSpace(secao) Then secao &= ":" & Environment.NewLine
                ' Inside each category, accommodations are logged in their own Ordem.
                For Each alunoAcomodacao In s.OrderBy(Function(x) x.Acomodacao.Ordem)
                    Dim caminhoAcomodacao = nomeMedida & secao & " - " & alunoAcomodacao.Acomodacao.Descricao
                    Dim log As New DL54_AcomodacaoAlunoLog(dados.AnoLetivo, dados.AplicacaoOrigem,
                                                             dados.IdTurma, dados.IdAluno, dados.IdMatricula,
                                                             dados.Disciplina.Id, dados.Disciplina.IdGrupo, dados.Disciplina.IdTipo,
                                                             caminhoAcomodacao, alunoAcomodacao.Deleted, userAndIp)
                    logs.Add(log)
                Next
            Next
        Next

        Return logs
    End Function
#End Region
End Class
