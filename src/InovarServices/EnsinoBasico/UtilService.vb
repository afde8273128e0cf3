Imports Dapper
Imports InovarDal.DALIDENT

Namespace Global.InovarServices.EnsinoBasico

    ''' <summary>
    ''' Name and identity lookups of students, subjects and teachers, and the audit text. Ids with no row are absent from the
    ''' dictionaries; an empty id list gives an empty dictionary without a query.
    ''' </summary>
    Public Class UtilService

        Public Shared Function DaIdentAlunos(idsAlunos As IEnumerable(Of Integer)) As Dictionary(Of Integer, IdentAluno)
            If idsAlunos Is Nothing OrElse Not idsAlunos.Any Then Return New Dictionary(Of Integer, IdentAluno)
            Using cn = EscolaDb.Abrir(EscolaDb.IDENT)
                Return cn.Query(Of IdentAluno)("SELECT Pk_Aluno, Nome, NumeroProcesso FROM Aluno WHERE Pk_Aluno = ANY(@ids)",
                                               New With {.ids = idsAlunos.Distinct.ToArray}).ToDictionary(Function(a) a.Pk_Aluno)
            End Using
        End Function

        Public Shared Function HashNomesAlunos(idsAlunos As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
            Return DaIdentAlunos(idsAlunos).ToDictionary(Function(x) x.Key, Function(x) x.Value.Nome)
        End Function

        ''' <summary>
        ''' Student id -> (process number, name).
        ''' </summary>
        Public Shared Function HashProcessosENomesAlunos(idsAlunos As IEnumerable(Of Integer)) As Dictionary(Of Integer, Tuple(Of Integer, String))
            Return DaIdentAlunos(idsAlunos).ToDictionary(Function(x) x.Key, Function(x) Tuple.Create(x.Value.NumeroProcesso, x.Value.Nome))
        End Function

        Public Shared Function HashNomesDisciplinas(idsDisciplinas As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
            Return HashNomeESiglaDisciplinas(InovarMais.Core.Shared.AppItem.INTERNET, idsDisciplinas).ToDictionary(Function(x) x.Key, Function(x) x.Value.Item1)
        End Function

        Public Shared Function HashNomesDisciplinasProfissional(idsDisciplinas As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
            Return HashNomeESiglaDisciplinas(InovarMais.Core.Shared.AppItem.Profissional, idsDisciplinas).ToDictionary(Function(x) x.Key, Function(x) x.Value.Item1)
        End Function

        ''' <summary>
        ''' Subject id -> (full name, sigla), from the vocational subsystem for Profissional, else
        ''' from the regular one.
        ''' </summary>
        Public Shared Function HashNomeESiglaDisciplinas(app As Integer, idsDisciplinas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Tuple(Of String, String))
            Dim retorno As New Dictionary(Of Integer, Tuple(Of String, String))
            If idsDisciplinas Is Nothing OrElse Not idsDisciplinas.Any Then Return retorno
            Using cn = EscolaDb.AbrirPorApp(app)
                For Each d In cn.Query(Of NomeSigla)("SELECT Pk_Disciplina AS Id, NomeExtenso AS Nome, Sigla FROM Disciplina WHERE Pk_Disciplina = ANY(@ids)",
                                                     New With {.ids = idsDisciplinas.Distinct.ToArray})
                    retorno(d.Id) = Tuple.Create(If(d.Nome, ""), If(d.Sigla, ""))
                Next
            End Using
            Return retorno
        End Function

        ''' <summary>
        ''' The suffix that names a subject's option group, e.g. " (Opção A)"; "" for no group (0)
        ''' or an unknown one. With abreviado the group's sigla is used instead of its name.
        ''' </summary>
        Public Shared Function ConstroiGrupoOpcaoDisciplinar(idGrupo As Integer, abreviado As Boolean) As String
            If idGrupo <= 0 Then Return ""
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                Dim g = cn.QueryFirstOrDefault(Of NomeSigla)("SELECT Pk_GrupoOpcaoDisciplinar AS Id, Nome, Sigla FROM GrupoOpcaoDisciplinar WHERE Pk_GrupoOpcaoDisciplinar = @idGrupo", New With {idGrupo})
                If g Is Nothing Then Return ""
                Dim texto As String = If(abreviado, g.Sigla, g.Nome)
                If String.IsNullOrWhiteSpace(texto) Then Return ""
                Return " (" & texto & ")"
            End Using
        End Function

        Friend Class NomeSigla
            Public Property Id As Integer
            Public Property Nome As String
            Public Property Sigla As String
        End Class

        ''' <summary>
        ''' The text stored in the audit columns (CreatedBy, ModifiedBy, the logs' User): the user
        ''' followed by the IP in parentheses, or the user alone when there is no IP; cut to max
        ''' characters when max is given.
        ''' </summary>
        Public Shared Function BuildBySubSonic(user As String, ip As String, Optional max As Integer = 0) As String
            Dim by As String = If(user, "")
            If Not String.IsNullOrEmpty(ip) Then by = If(by.Length = 0, ip, by & " (" & ip & ")")
            If max > 0 AndAlso by.Length > max Then by = by.Substring(0, max)
            Return by
        End Function

        ''' <summary>
        ''' Teacher id -> name, from the regular subsystem's teachers. Ids with no row are absent; an
        ''' empty id list gives an empty dictionary without a query.
        ''' </summary>
        Public Shared Function HashNomesProfessores(idsProfessores As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
            Dim retorno As New Dictionary(Of Integer, String)
            If idsProfessores Is Nothing OrElse Not idsProfessores.Any Then Return retorno
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                For Each p In cn.Query(Of NomeSigla)("SELECT Pk_Professor AS Id, Nome FROM Professor WHERE Pk_Professor = ANY(@ids)",
                                                     New With {.ids = idsProfessores.Distinct.ToArray})
                    retorno(p.Id) = If(p.Nome, "")
                Next
            End Using
            Return retorno
        End Function

    End Class

End Namespace
