Imports Dapper
Imports InovarDal.DALIDENT

Namespace Global.InovarServices.EnsinoBasico

    ''' <summary>
    ''' Name and identity lookups of students and subjects. Ids with no row are absent from the
    ''' dictionaries; an empty id list gives an empty dictionary without a query.
    ''' </summary>
    Partial Public Class UtilService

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

    End Class

End Namespace
