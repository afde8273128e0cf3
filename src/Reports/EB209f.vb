' Builds EB209_RTP_PEI_PIT reports for a DL54 processo and can merge them into one exported file.
' GetAllReports loads the processo once, fills one MyData and asks GetReport for the RTP, PEI and
' PIT kinds under the IDs EB209f, EB209g and EB209h. GetReport acts only when the processo's
' matching Tem flag is set, and loads that kind's questionário and answers. The private GetReport
' then gathers student, class, guardian and school data into a Dados and binds it to a new report,
' with answers joined to questions by ID and sorted by a combined key.
Imports Relatorios.Alunos
Imports InovarServices
Imports InovarMais.Core.Extensions

Namespace Reports
    Public Class EB209f

        ''' <summary>
        ''' Its properties are writable so GetAllReports can reuse one instance and change Tipo and
        ''' IDRelatorio between reports.
        ''' </summary>
        Public Class MyData
            Public Property Tipo As EB209_RTP_PEI_PIT.Relatorio
            Public Property AnoLetivo As Integer
            ''' <summary>
            ''' The school year as printed: GetAllReports builds it from the year, a slash and the
            ''' last two digits of the following year.
            ''' </summary>
            Public Property AnoLetivoTexto As String
            Public Property IDRelatorio As String

            Public Property NomeDiretor As String


            Public Property FontSize As Integer
            Public Property MostraLogotipoRodape As Boolean


            Sub New(tipo As EB209_RTP_PEI_PIT.Relatorio, idRelatorio As String, anoLetivo As Integer, anoLetivoTexto As String, nomeDiretor As String,
                    Optional fontSize As Integer = 8, Optional mostraLogotipoRodape As Boolean = False)
                Me.Tipo = tipo
                Me.AnoLetivo = anoLetivo
                Me.AnoLetivoTexto = anoLetivoTexto

                Me.IDRelatorio = idRelatorio
                Me.NomeDiretor = nomeDiretor
                Me.FontSize = fontSize
                Me.MostraLogotipoRodape = mostraLogotipoRodape
            End Sub

        End Class

        ''' <summary>
        ''' Returns Nothing, not an empty array, when GetAllReports yields no report. Otherwise
        ''' every report goes into one ReportBook, which is exported in formato.
        ''' </summary>
        Public Shared Function GetAllReportsAsByteArray(idProcesso As Integer, onlyIfAprovadoEE As Boolean, formato As InovarMais.Core.Shared.DownloadContentType) As Byte()

            Dim x = GetAllReports(idProcesso, onlyIfAprovadoEE)

            If x Is Nothing OrElse Not x.Any Then Return Nothing

            Dim b As New Telerik.Reporting.ReportBook()
            b.Reports.AddRange(x)

            Return b.Export(formato)

        End Function

        ''' <summary>
        ''' Always returns a list. It is empty when the id is not positive, when the processo or its
        ''' Sinalizacao is missing, or when onlyIfAprovadoEE is set and IsAprovadoEE is false.
        ''' </summary>
        Public Shared Function GetAllReports(idProcesso As Integer, onlyIfAprovadoEE As Boolean) As List(Of EB209_RTP_PEI_PIT)
            Dim rr As New List(Of EB209_RTP_PEI_PIT)

            If idProcesso <= 0 Then Return rr

            Dim p = DL54_Service.GetProcessoCompletoById(idProcesso)
            If p Is Nothing OrElse p.Sinalizacao Is Nothing Then Return rr
            If onlyIfAprovadoEE AndAlso Not p.IsAprovadoEE Then Return rr

            Dim anoLetivo As Integer = p.Sinalizacao.AnoLetivo
            ' Substring(2) drops the first two characters of the next year, so a four-digit year
            ' keeps its last two digits. With anoLetivo 123 the text would be 123/4.
            Dim anoLetivoTexto = "{0}/{1}".FormatWith(anoLetivo, CStr(anoLetivo + 1).Substring(2))

            ' The name read here fills both NomeDiretor and NomePresidenteCP in every report of
            ' the run.
            Dim diretor As String = New GLOBAL_.EscolaService().TryGetDadosEscola(1).NomeOrgaoGestao
            ' The loop below overwrites the Tipo and IDRelatorio given here; only the year values,
            ' the director name and font size 8 carry through.
            Dim conf As New MyData(EB209_RTP_PEI_PIT.Relatorio.RTP, "EB209f", anoLetivo, anoLetivoTexto, diretor, 8)

            Dim d As New Dictionary(Of String, EB209_RTP_PEI_PIT.Relatorio)
            d.Add("EB209f", EB209_RTP_PEI_PIT.Relatorio.RTP)
            d.Add("EB209g", EB209_RTP_PEI_PIT.Relatorio.PEI)
            d.Add("EB209h", EB209_RTP_PEI_PIT.Relatorio.PIT)

            ' conf can be reused because the private GetReport copies its values into Dados and
            ' the report before returning.
            For Each k In d
                conf.Tipo = k.Value
                conf.IDRelatorio = k.Key
                Dim rel = EB209f.GetReport(conf, p)
                ' A kind the processo lacks comes back as Nothing and is skipped, so the list
                ' holds zero to three reports.
                If rel IsNot Nothing Then rr.Add(rel)
            Next

            Return rr
        End Function

        ''' <summary>
        ''' Picks a builder only when conf.Tipo matches a kind whose Tem flag is true on the
        ''' processo. Otherwise, or when the processo or its Sinalizacao is missing, it returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetReport(conf As MyData, processo As DL54_ProcessoCompleto) As Relatorios.Alunos.EB209_RTP_PEI_PIT

            If processo Is Nothing OrElse processo.Sinalizacao Is Nothing Then Return Nothing

            Dim resp As Relatorios.Alunos.EB209_RTP_PEI_PIT = Nothing
            If conf.Tipo = EB209_RTP_PEI_PIT.Relatorio.RTP AndAlso processo.TemRTP Then
                resp = GetReportRTP(conf, processo)
            ElseIf conf.Tipo = EB209_RTP_PEI_PIT.Relatorio.PEI AndAlso processo.TemPEI Then
                resp = GetReportPEI(conf, processo)
            ElseIf conf.Tipo = EB209_RTP_PEI_PIT.Relatorio.PIT AndAlso processo.TemPIT Then
                resp = GetReportPIT(conf, processo)
            End If

            Return resp
        End Function

        ''' <summary>
        ''' A non-positive id returns Nothing without a lookup; any other id loads the processo and
        ''' defers to the overload above.
        ''' </summary>
        Public Shared Function GetReport(conf As MyData, idProcesso As Integer) As Relatorios.Alunos.EB209_RTP_PEI_PIT
            If idProcesso <= 0 Then Return Nothing
            Dim p = DL54_Service.GetProcessoCompletoById(idProcesso)
            Return GetReport(conf, p)
        End Function


        ''' <summary>
        ''' Each kind's helper loads that kind's questionário and passes the processo's own answer
        ''' set for the same kind.
        ''' </summary>
        Private Shared Function GetReportRTP(conf As MyData, processo As DL54_ProcessoCompleto) As Relatorios.Alunos.EB209_RTP_PEI_PIT
            Dim x = DL54_QuestionarioService.GetQuestionarioRTP(processo)
            Return GetReport(conf, EB209_RTP_PEI_PIT.Relatorio.RTP, processo, x, processo.RTP)
        End Function

        Private Shared Function GetReportPEI(conf As MyData, processo As DL54_ProcessoCompleto) As Relatorios.Alunos.EB209_RTP_PEI_PIT

            Dim x = DL54_QuestionarioService.GetQuestionarioPEI(processo)
            Return GetReport(conf, EB209_RTP_PEI_PIT.Relatorio.PEI, processo, x, processo.PEI)

        End Function

        Private Shared Function GetReportPIT(conf As MyData, processo As DL54_ProcessoCompleto) As Relatorios.Alunos.EB209_RTP_PEI_PIT

            Dim x = DL54_QuestionarioService.GetQuestionarioPIT(processo, True)
            Return GetReport(conf, EB209_RTP_PEI_PIT.Relatorio.PIT, processo, x, processo.PIT)

        End Function

        ''' <summary>
        ''' Returns Nothing when resps is missing, even if the processo's Tem flag was set.
        ''' Otherwise it builds and binds one report of kind tipo.
        ''' </summary>
        Private Shared Function GetReport(conf As MyData, tipo As EB209_RTP_PEI_PIT.Relatorio, processo As DL54_ProcessoCompleto, q As InovarDal.QuestionariosCommonObjects.QQuestionario, resps As InovarDal.IdentOrmModel.DL54_QuestionarioRespostas) As Relatorios.Alunos.EB209_RTP_PEI_PIT

            If processo Is Nothing OrElse processo.Sinalizacao Is Nothing OrElse resps Is Nothing Then Return Nothing

            Dim qRespostas = GetDadosPerguntasRespostas(q, resps)

            Dim dadosAluno = New GLOBAL_.AlunoService().DaNomeEDataNascimentoAluno(processo.Sinalizacao.IdAluno)
            ' The class data found here must not be Nothing. It drives the class name, level,
            ' student year, school, class director and guardian lookups below.
            Dim dadosTurmaAluno = DL54_Service_PorAplicacao.GetTurmaAluno(processo.Sinalizacao.IdAluno, processo.Sinalizacao.AnoLetivo)

            Dim nomeDiretorTurma = GLOBAL_.TurmaService.GetNomeDirectorTurma(dadosTurmaAluno.DadosTurma.Aplicacao, dadosTurmaAluno.DadosTurma.IdTurma)

            Dim dadosEE = New GLOBAL_.MatriculaService().DaDadosEncarregadoEducacaoPelaMatricula(dadosTurmaAluno.IdMatricula, dadosTurmaAluno.DadosTurma.Aplicacao)


            Dim utilSrv As New GLOBAL_.UtilService

            Dim d As New EB209_RTP_PEI_PIT.Dados()

            d.IDRelatorio = conf.IDRelatorio
            d.AnoLetivo = conf.AnoLetivoTexto
            If processo.Homologacao.HasValue Then
                d.DataHomologacao = processo.Homologacao.Value.To_ddmmyyyy_ZeroPadded
            End If

            d.NomeCoordenadorIMP = nomeDiretorTurma
            d.NomeDiretor = conf.NomeDiretor
            d.NomePresidenteCP = conf.NomeDiretor
            ' The EMAEI coordinator is looked up as of the answers' date and is left unset when
            ' the answers have no date.
            If resps.Data.HasValue Then
                d.NomeEMAEI = DL54_EquipaEMAEIService.GetNomeCoordenadorEMAEI(resps.Data.Value)
            End If

            d.NomeTurma = dadosTurmaAluno.DadosTurma.NomeTurmaComAno

            d.NivelEducacaoEnsino = dadosTurmaAluno.NivelEnsino

            d.AnoEscolaridade = dadosTurmaAluno.AnoAluno

            d.Nome = dadosAluno.Item1
            d.Escola = New GLOBAL_.EscolaService().GetNomeEscolaPeloPK(dadosTurmaAluno.IdEscola)
            d.NomeEE = dadosEE.Nome
            Dim y = dadosAluno.Item2
            ' Without a birth date, DataDeNascimento and Idade stay unset. With one, age is
            ' measured at the answers' date when there is one; otherwise GetIdadeAluno derives it
            ' from conf.AnoLetivo and the student's year id.
            If y.HasValue Then
                d.DataDeNascimento = y.Value.To_ddmmyyyy_ZeroPadded
                If resps.Data.HasValue Then
                    d.Idade = utilSrv.CalculaIdade(y.Value.Date, resps.Data.Value.Date)
                Else
                    d.Idade = DL54_Service.GetIdadeAluno(dadosTurmaAluno.DadosTurma.Aplicacao, y.Value.Date, conf.AnoLetivo, dadosTurmaAluno.IdAnoAluno)
                End If
            End If

            d.Questionario = qRespostas

            ' Only one responsible list is filled: PIT reports get ResponsaveisPIT, and RTP and
            ' PEI reports get ResponsaveisImplementacaoMedidas.
            If tipo = EB209_RTP_PEI_PIT.Relatorio.PIT Then
                d.ResponsaveisPIT = processo.ResponsaveisPIT.Select(Function(r) New SubDL54_Responsaveis.Responsavel(r.NomeElemento, r.NomeDisciplina)).ToList()
            Else
                d.ResponsaveisMedidas = processo.ResponsaveisImplementacaoMedidas.Select(Function(r) New SubDL54_Responsaveis.Responsavel(r.NomeElemento, r.NomeDisciplina)).ToList()
            End If

            Dim rel As New EB209_RTP_PEI_PIT(tipo, conf.FontSize, conf.MostraLogotipoRodape)
            rel.SetToReport(d)

            Return rel

        End Function

        ''' <summary>
        ''' Flattens every section's questions with the key q.Ordem*100000 + s.Ordem*10000 +
        ''' p.Ordem. For questionnaire 1, section 2 and question 3 the key is 120003. Because
        ''' q.Ordem is the same on every row, sections stay grouped only while question orders stay
        ''' below 10000.
        ''' </summary>
        Private Shared Function GetDadosPerguntasRespostas(q As InovarDal.QuestionariosCommonObjects.QQuestionario, r As InovarDal.QuestionariosCommonObjects.QQuestionarioRespostas) As List(Of SubQuestionarios_Perguntas.Formula)
            Dim t = q.Seccoes.SelectMany(Function(s) s.Perguntas, Function(s, p) New With {.Titulo = q.Titulo, .seccaoQuestionario = s.Nome, .pergunta = p, .ordem = q.Ordem * 100000 + s.Ordem * 10000 + p.Ordem, .opcoes = p.OpcoesDeResposta, .tipoResposta = CInt(p.TipoDeResposta), .mostraTextoPergunta = p.MostrarTextoImpressoes})

            ' The inner join keeps only questions that have an entry in r.Respostas, which is
            ' keyed by question ID, and drops answers that match no question. Question text is
            ' blanked when MostrarTextoImpressoes is false.
            Return (From re In r.Respostas Join p In t On re.Key Equals p.pergunta.ID
                    Select New SubQuestionarios_Perguntas.Formula() With {
                           .SeccaoPergunta = p.seccaoQuestionario,
                           .Pergunta = If(p.mostraTextoPergunta, p.pergunta.Texto, ""),
                           .Respostas = GetRespostas(re.Value),
                           .Ordem = p.ordem,
                           .OpcoesResposta = GetOpcoesResposta(p.opcoes),
                           .TipoResposta = p.tipoResposta,
                           .PreencherRespostas = True
                    }
             ).OrderBy(Function(y) y.Ordem).ToList()

        End Function

        ''' <summary>
        ''' Copies each answer's text and free text; no items gives an empty list rather than
        ''' Nothing.
        ''' </summary>
        Private Shared Function GetRespostas(resps As List(Of InovarDal.QuestionariosCommonObjects.QResposta)) As List(Of SubQuestionarios_Perguntas.Resposta)
            If Not resps.HasItems Then Return New List(Of SubQuestionarios_Perguntas.Resposta)

            Return (From r In resps
                     Select New SubQuestionarios_Perguntas.Resposta() With {
                             .ValorTexto = r.ValorText,
                             .ValorTextoLivre = r.ValorTextoLivre
                     }).ToList()
        End Function

        ''' <summary>
        ''' Copies each option's value and whether it accepts free text; no items gives an empty
        ''' list.
        ''' </summary>
        Private Shared Function GetOpcoesResposta(opcoes As List(Of InovarDal.QuestionariosCommonObjects.QOpcaoResposta)) As List(Of SubQuestionarios_Perguntas.OpcaoResposta)
            If Not opcoes.HasItems Then Return New List(Of SubQuestionarios_Perguntas.OpcaoResposta)

            Return (From o In opcoes
                     Select New SubQuestionarios_Perguntas.OpcaoResposta() With {
                             .Opcao = o.Valor,
                             .AceitaTextoLivre = o.AceitaTextoLivre
                     }).ToList()
        End Function

    End Class

End Namespace
