' Reads and saves each student's justification text and difficulty strategies for one discipline.
' A record is found by the enrolment, origin application, discipline, group and discipline type.
' Save fetches that record and then updates it or creates it before persisting it with the user
' and IP. Read methods convert the stored entities into DTOs. A single lookup turns a missing
' record into an empty DTO, and the per-student listing attaches each discipline's abbreviation.
Imports InovarDal
Imports InovarMais.Core
Imports System.Linq.Expressions
Imports InovarDal.IdentDataConnection
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core.Shared


Public Class DL54_FundamentacaoProfessorService

#Region "Métodos auxiliares"
    ''' <summary>
    ''' All five key fields must match. FirstOrDefault gives Nothing when no row matches.
    ''' </summary>
    Private Shared Function GetFromDBByAlunoDisciplina(idMatricula As Int32, aplicacaoOrigem As Int32, idDisciplina As Int32, idGrupo As Int32, idTipoDisciplina As Int32) As IdentOrmModel.DL54_FundamentacaoAlunoDisciplina
        Return FirstOrDefault(Of IdentOrmModel.DL54_FundamentacaoAlunoDisciplina)(Function(x) x.IdMatricula = idMatricula AndAlso x.AplicacaoOrigem = aplicacaoOrigem AndAlso x.IdDisciplina = idDisciplina AndAlso x.IdGrupo = idGrupo AndAlso x.IdTipoDisciplina = idTipoDisciplina)
    End Function

    ''' <summary>
    ''' dados.Disciplina must be set, because its Id, IdGrupo and IdTipo complete the key.
    ''' </summary>
    Private Shared Function GetFromDBByAlunoDisciplina(dados As DadosAlunoDisciplina) As IdentOrmModel.DL54_FundamentacaoAlunoDisciplina
        Return GetFromDBByAlunoDisciplina(dados.IdMatricula, dados.AplicacaoOrigem, dados.Disciplina.Id, dados.Disciplina.IdGrupo, dados.Disciplina.IdTipo)
    End Function
#End Region


    ''' <summary>
    ''' Never returns Nothing. A missing record becomes a DTO with Id 0, professor 0 and empty
    ''' texts.
    ''' </summary>
    Public Shared Function GetByAlunoDisciplina(dados As DadosAlunoDisciplina) As DL54_FundamentacaoAlunoDisciplina
        Return ToDTOSingle(GetFromDBByAlunoDisciplina(dados), dados)
    End Function

    ''' <summary>
    ''' Filters only by school year and student, so it returns rows from every origin application
    ''' and discipline, each with its discipline abbreviation.
    ''' </summary>
    Public Shared Function GetByAluno(anoLetivo As Int32, idAluno As Int32) As List(Of DL54_FundamentacaoAlunoDisciplina)

        Dim s = [Select](Of IdentOrmModel.DL54_FundamentacaoAlunoDisciplina)(Function(x) x.AnoLetivo = anoLetivo AndAlso x.IdAluno = idAluno)

        Return ToDTOComNomeDisciplina(s)

    End Function

    ''' <summary>
    ''' Works as an upsert. A new record starts with Id 0, but an existing one keeps its student,
    ''' class and IdProfessor, so idProfessor is stored only on creation.
    ''' </summary>
    Public Shared Sub Save(dados As DadosAlunoDisciplina, fundamentacao As String, estrategias As String, idProfessor As Int32, user As String, ip As String)

        Dim registo As IdentOrmModel.DL54_FundamentacaoAlunoDisciplina = GetFromDBByAlunoDisciplina(dados)

        If registo Is Nothing Then
            registo = New IdentOrmModel.DL54_FundamentacaoAlunoDisciplina(0, dados.IdAluno, dados.AnoLetivo, dados.IdTurma, dados.AplicacaoOrigem, dados.IdMatricula, dados.Disciplina.Id, dados.Disciplina.IdGrupo, dados.Disciplina.IdTipo, idProfessor, fundamentacao, estrategias)
        Else
            registo.Fundamentacao = fundamentacao
            registo.EstrategiasDificuldades = estrategias
        End If

        ' The user and IP are combined by DL54_Service.BuildUserAndIp and passed along with the
        ' record to the save.
        IdentDataConnection.Save(registo, DL54_Service.BuildUserAndIp(user, ip))

    End Sub


    Private Shared Sub SetLog(original As IdentOrmModel.DL54_FundamentacaoAlunoDisciplina, fundamentacao As String, estrategias As String)

        If original Is Nothing OrElse original.Id = 0 Then

            If Not String.IsNullOrWhiteSpace(fundamentacao) Then
            End If

            If Not String.IsNullOrWhiteSpace(estrategias) Then
            End If

        End If

    End Sub


#Region "Conversão para DTO"
    Private Shared Function ToDTOComNomeDisciplina(source As IEnumerable(Of IdentOrmModel.DL54_FundamentacaoAlunoDisciplina)) As List(Of DL54_FundamentacaoAlunoDisciplina)
        Dim lista As New List(Of DL54_FundamentacaoAlunoDisciplina)
        Dim siglas As Dictionary(Of Int32, String)

        ' Grouping by origin application means HashSiglasDisciplinas runs once per application
        ' with distinct discipline ids. For example, rows for application 1 with disciplines 5, 5
        ' and 7 give one call with {5, 7}.
        For Each mat In source.GroupBy(Function(x) x.AplicacaoOrigem)
            siglas = DL54_Service_PorAplicacao.HashSiglasDisciplinas(mat.Key, (From disc In mat Select disc.IdDisciplina).Distinct())

            For Each grupo In mat.GroupBy(Function(x) x.IdDisciplina)

                ' A discipline with no abbreviation in the dictionary gets an empty string instead
                ' of raising KeyNotFoundException.
                Dim siglaDisciplina As String = If(siglas.ContainsKey(grupo.Key), siglas(grupo.Key), "")

                For Each s In grupo
                    Dim d As New DL54_Disciplina(s.IdDisciplina, s.IdGrupo, s.IdTipoDisciplina)
                    ' The stored AplicacaoOrigem integer is cast back to the AppItem enum here.
                    Dim dados As New DadosAlunoDisciplina(s.IdAluno, s.AnoLetivo, s.IdTurma, CType(s.AplicacaoOrigem, AppItem), s.IdMatricula, d, siglaDisciplina)
                    lista.Add(New DL54_FundamentacaoAlunoDisciplina(s.Id, s.IdProfessor, dados, s.Fundamentacao, s.EstrategiasDificuldades))
                Next
            Next

        Next

        Return lista

    End Function


    Private Shared Function ToDTO(source As IEnumerable(Of IdentOrmModel.DL54_FundamentacaoAlunoDisciplina), dados As DadosAlunoDisciplina) As List(Of DL54_FundamentacaoAlunoDisciplina)
        Return source.Select(Function(s) ToDTOSingle(s, dados)).ToList()

    End Function

    Private Shared Function ToDTOSingle(s As IdentOrmModel.DL54_FundamentacaoAlunoDisciplina, dados As DadosAlunoDisciplina) As DL54_FundamentacaoAlunoDisciplina
        ' Used when the lookup found no row. The caller's dados are kept, so the empty DTO still
        ' identifies the student and discipline.
        If s Is Nothing Then Return New DL54_FundamentacaoAlunoDisciplina(0, 0, dados, "", "")

        Return New DL54_FundamentacaoAlunoDisciplina(s.Id, s.IdProfessor, dados, s.Fundamentacao, s.EstrategiasDificuldades)
    End Function
#End Region

End Class
