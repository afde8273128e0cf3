Imports Dapper

Namespace Global.InovarServices.GLOBAL_

    ''' <summary>
    ''' Links between teachers and the school's users (table utilizador of the Ident database).
    ''' </summary>
    Public Class UtilizadoresService

        ''' <summary>
        ''' The id of the user of the given teacher; 0 when the teacher has no user.
        ''' </summary>
        Public Shared Function GetIdUtilizador(idProfessor As Integer) As Integer
            Using cn = EscolaDb.Abrir(EscolaDb.IDENT)
                Return cn.QueryFirstOrDefault(Of Integer)("SELECT id FROM utilizador WHERE idprofessor = @idProfessor ORDER BY id", New With {idProfessor})
            End Using
        End Function

    End Class

End Namespace
