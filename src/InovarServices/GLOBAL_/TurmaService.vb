Imports InovarMais.Core.Shared
Imports Dapper

Namespace Global.InovarServices.GLOBAL_

    ''' <summary>
    ''' The class director of a class of the regular or the vocational subsystem.
    ''' </summary>
    Public Class TurmaService

        ''' <summary>
        ''' The teacher id of the class's director; 0 when the class has none.
        ''' </summary>
        Public Shared Function GetIdDirectorTurma(aplicacao As AppItem, idTurma As Integer) As Integer
            Using cn = EscolaDb.AbrirPorApp(aplicacao)
                Return If(cn.QueryFirstOrDefault(Of Integer?)("SELECT Fk_ProfessorDirectorTurma FROM Turma WHERE Pk_Turma = @idTurma", New With {idTurma}), 0)
            End Using
        End Function

        ''' <summary>
        ''' The name of the class's director; empty when the class has none.
        ''' </summary>
        Public Shared Function GetNomeDirectorTurma(aplicacao As AppItem, idTurma As Integer) As String
            Dim idProfessor = GetIdDirectorTurma(aplicacao, idTurma)
            Dim hash = EnsinoBasico.UtilService.HashNomesProfessores({idProfessor})
            Return If(hash.ContainsKey(idProfessor), hash(idProfessor), String.Empty)
        End Function

    End Class

End Namespace
