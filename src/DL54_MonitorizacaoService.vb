' Builds monitoring rows for one school year. It loads the year's processes and, in one grouped
' query, the categories of each process's decided measures. Then it loads student names and
' classes and makes one DTO per process, with a state derived from its categories, homologation
' and guardian approval.
Imports System.Data
Imports System.Linq
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Collections
Imports InovarDal.IdentOrmModel
Imports InovarDal.IdentDataConnection
Imports ServiceStack.OrmLite
Imports SS = ServiceStack.OrmLite
Imports InovarServices.EnsinoBasico
Imports DL54.DL54_Service

Public Class DL54_MonitorizacaoService

    Public Shared Function GetRegistosMonitorizacao(anoLetivo As Int32, apenasMatriculados As Boolean) As List(Of DL54_DTOMonitorizacao)
        Dim lista = New List(Of DL54_DTOMonitorizacao)
        Dim processos As List(Of DL54_ProcessoSimples) = New List(Of DL54_ProcessoSimples)
        Dim medidasPorProcesso = New Dictionary(Of Int32, List(Of Int32))

        Using cn As IDbConnection = DBFactory.OpenDbConnection()
            processos = GetProcessosSimples(cn, anoLetivo, Nothing)
            If processos.Any Then
                Dim idsProcessos = processos.Select(Function(x) x.Id)
                ' Grouping by process and category gives each category once per process, and only
                ' decided measures count.
                Dim sql = "select IdProcesso, IdCategoria from DL54_ProcessoMedidas pm join DL54_Medida m on pm.IdMedida = m.Id " &
                            "where pm.Decidida='True' and IdProcesso in ({0}) group by IdProcesso, IdCategoria"
                ' Gives process id mapped to its list of category ids; processes without decided
                ' measures are absent.
                medidasPorProcesso = cn.Lookup(Of Int32, Int32)(String.Format(sql, idsProcessos.ToCsv))
            End If
        End Using

        If Not processos.Any Then Return lista

        Dim idsAlunos = processos.Select(Function(x) x.IdAluno).ToList()
        Dim dicAlunos = UtilService.HashProcessosENomesAlunos(idsAlunos)
        Dim dicTurmas = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, anoLetivo, apenasMatriculados)

        For Each processo In processos
            ' Processes whose student has no name entry are left out.
            If Not dicAlunos.ContainsKey(processo.IdAluno) Then Continue For

            Dim d As New DL54_Turma
            ' With apenasMatriculados, processes without a class are left out; otherwise they get
            ' an empty DL54_Turma.
            If Not dicTurmas.ContainsKey(processo.IdAluno) Then
                If apenasMatriculados Then
                    Continue For
                End If
            Else
                Dim turmaAluno = dicTurmas(processo.IdAluno)
                d = turmaAluno.DadosTurma
            End If

            Dim tupAluno = dicAlunos(processo.IdAluno)
            Dim lstCategorias As HashSet(Of Int32) = New HashSet(Of Int32)
            ' The category set stays empty when the process has no decided measures, and that
            ' empty set is what the state is computed from.
            If medidasPorProcesso.ContainsKey(processo.Id) Then lstCategorias = New HashSet(Of Int32)(medidasPorProcesso(processo.Id))
            Dim estado = GetEstadoProcesso(lstCategorias, processo.Homologacao, processo.RTPAprovadoPorEE).ToString()

            Dim r = New DL54_DTOMonitorizacao(processo.Id, processo.IdAluno, tupAluno.Item1, tupAluno.Item2, d, lstCategorias, processo.NSE, processo.PIT, processo.PEI, estado)
            r.RedutorTurma = processo.RTP_ReduzTurma
            lista.Add(r)
        Next

        Return lista
    End Function

End Class
