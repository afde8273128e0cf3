Imports Dapper

Namespace Global.InovarServices.API.Turmas

    Public Class TurmaSimples
        Public Property IdTurma As Integer
        Public Property IdAno As Integer
        Public Property Nome As String
    End Class

    Public Class TurmaRegularService

        ''' <summary>
        ''' Class id -> year id and name, from the application's subsystem; unknown ids are absent.
        ''' </summary>
        Public Shared Function GetNomesTurmas(app As InovarMais.Core.Shared.AppItem, idsTurmas As List(Of Integer)) As Dictionary(Of Integer, TurmaSimples)
            ' An empty or missing id list returns an empty dictionary without opening a
            ' connection; ANY of an empty array would match nothing anyway.
            If idsTurmas Is Nothing OrElse Not idsTurmas.Any Then Return New Dictionary(Of Integer, TurmaSimples)
            Using cn = EscolaDb.AbrirPorApp(app)
                ' COALESCE turns a null Fk_Ano into IdAno 0. ToDictionary would throw on a
                ' repeated IdTurma, and ids with no row are simply absent from the result.
                Return cn.Query(Of TurmaSimples)("SELECT Pk_Turma AS IdTurma, COALESCE(Fk_Ano, 0) AS IdAno, Nome FROM Turma WHERE Pk_Turma = ANY(@ids)",
                                                 New With {.ids = idsTurmas.ToArray}).ToDictionary(Function(t) t.IdTurma)
            End Using
        End Function

    End Class

End Namespace
