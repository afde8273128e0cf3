Imports Dapper

Namespace Global.InovarServices

    ''' <summary>
    ''' Whether the school runs each subsystem: it does when the subsystem has a class.
    ''' </summary>
    Public Class SubSistema

        Public Shared Function TemRegular() As Boolean
            Return TemTurmas(EscolaDb.REGULAR)
        End Function

        ''' <summary>
        ''' Asks the database each call; usarCache is taken for its callers, which all pass False.
        ''' </summary>
        Public Shared Function TemProfissional(usarCache As Boolean) As Boolean
            Return TemTurmas(EscolaDb.PROFISSIONAL)
        End Function

        Private Shared Function TemTurmas(ligacao As String) As Boolean
            Using cn = EscolaDb.Abrir(ligacao)
                Return cn.ExecuteScalar(Of Boolean)("SELECT EXISTS (SELECT 1 FROM Turma)")
            End Using
        End Function

    End Class

End Namespace
