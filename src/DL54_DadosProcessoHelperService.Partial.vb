Imports InovarDal.IdentDataConnection
Imports InovarDal.IdentOrmModel
Imports ServiceStack.OrmLite

Partial Friend Class DL54_DadosProcessoHelperService

    ''' <summary>
    ''' Reads the process row (kept when getProcesso), its referral (when getSinalizacao), and always its
    ''' measures, responsibles, internships and the questionnaire answers of the given types. An unknown
    ''' id gives empty parts.
    ''' </summary>
    Friend Shared Function GetDadosProcesso(idProcesso As Integer, getSinalizacao As Boolean, getProcesso As Boolean, tipos As List(Of DL54_TipoQuestionario)) As DadosProcessoRaw
        Dim res As New DadosProcessoRaw

        Using db = DBFactory.OpenDbConnection()
            Dim processo = db.FirstOrDefault(Of DL54_Processo)(Function(x) x.Id = idProcesso)
            If processo Is Nothing Then Return res

            If getProcesso Then res.Processo = processo
            If getSinalizacao Then res.Sinalizacao = db.FirstOrDefault(Of InovarDal.IdentOrmModel.DL54_Sinalizacao)(Function(x) x.Id = processo.IdSinalizacao)

            res.Medidas = db.Select(Of DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso)
            res.Responsaveis = db.Select(Of DL54_Responsavel)(Function(x) x.IdProcesso = idProcesso)
            res.Estagios = db.Select(Of InovarDal.IdentOrmModel.DL54_Estagio)(Function(x) x.IdProcesso = idProcesso)
            If tipos IsNot Nothing AndAlso tipos.Any Then
                res.Questionarios = db.Select(Of DL54_QuestionarioRespostas)(Function(x) x.IdProcesso = idProcesso) _
                    .Where(Function(x) tipos.Contains(CType(x.Tipo, DL54_TipoQuestionario))).ToList
            End If
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Saves the data of a process in one transaction: with novaSinalizacao the referral is inserted
    ''' and the process pointed at it; the process is inserted or updated; its measures, responsibles and
    ''' internships become exactly the given lists; the given questionnaire answers are saved (none
    ''' deleted); the given sub-measures and justifications of the process's year are saved. False, with
    ''' nothing written, on any failure.
    ''' </summary>
    Friend Shared Function TrySaveDadosProcesso(dados As DadosProcessoRaw, novaSinalizacao As Boolean, user As String, ip As String) As Boolean
        Dim userIp = DL54_Service.BuildUserAndIp(user, ip)
        Try
            Using db = DBFactory.OpenWriteConnection(), t = db.OpenTransaction()
                If novaSinalizacao Then
                    db.Save(dados.Sinalizacao, userIp)
                    dados.Processo.IdSinalizacao = dados.Sinalizacao.Id
                End If
                db.Save(dados.Processo, userIp)
                Dim idProcesso = dados.Processo.Id

                dados.Medidas.ForEach(Sub(x) x.IdProcesso = idProcesso)
                dados.Responsaveis.ForEach(Sub(x) x.IdProcesso = idProcesso)
                dados.Estagios.ForEach(Sub(x) x.IdProcesso = idProcesso)
                For Each q In dados.Questionarios
                    q.IdProcesso = idProcesso
                    q.IdAluno = dados.Processo.IdAluno
                    q.AnoLetivo = dados.Processo.AnoLetivo
                Next

                DeleteAusentes(Of DL54_ProcessoMedidas)(db, db.Select(Of DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso).Select(Function(x) x.Id), dados.Medidas.Select(Function(x) x.Id))
                DeleteAusentes(Of DL54_Responsavel)(db, db.Select(Of DL54_Responsavel)(Function(x) x.IdProcesso = idProcesso).Select(Function(x) x.Id), dados.Responsaveis.Select(Function(x) x.Id))
                DeleteAusentes(Of InovarDal.IdentOrmModel.DL54_Estagio)(db, db.Select(Of InovarDal.IdentOrmModel.DL54_Estagio)(Function(x) x.IdProcesso = idProcesso).Select(Function(x) x.Id), dados.Estagios.Select(Function(x) x.Id))

                dados.Medidas.ForEach(Sub(x) db.Save(x, userIp))
                dados.Responsaveis.ForEach(Sub(x) db.Save(x, userIp))
                dados.Estagios.ForEach(Sub(x) db.Save(x, userIp))
                dados.Questionarios.ForEach(Sub(x) db.Save(x, userIp))
                ' Only those of the process's year: an import that does not carry them over leaves them in the source year.
                dados.SubMedidas.Where(Function(x) x.AnoLetivo = dados.Processo.AnoLetivo).ToList.ForEach(Sub(x) db.Save(x, userIp))
                dados.FundamentacoesAlunoDisciplina.Where(Function(x) x.AnoLetivo = dados.Processo.AnoLetivo).ToList.ForEach(Sub(x) db.Save(x, userIp))

                t.Commit()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub DeleteAusentes(Of T)(db As IDbConnection, idsExistentes As IEnumerable(Of Integer), idsAManter As IEnumerable(Of Integer))
        Dim idsApagar = idsExistentes.Except(idsAManter).ToList
        If idsApagar.Any Then db.DeleteByIds(Of T)(idsApagar)
    End Sub

End Class
