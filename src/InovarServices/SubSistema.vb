Imports Dapper

Namespace Global.InovarServices

    ''' <summary>
    ''' Whether the school runs each subsystem: it does when the subsystem has a class.
    ''' </summary>
    Public Class SubSistema

        Private Shared _temProfissional As Boolean?

        Public Shared Function TemRegular() As Boolean
            Return TemTurmas(EscolaDb.REGULAR)
        End Function

        ''' <summary>
        ''' With usarCache the first answer is kept for later calls.
        ''' </summary>
        Public Shared Function TemProfissional(usarCache As Boolean) As Boolean
            If usarCache AndAlso _temProfissional.HasValue Then Return _temProfissional.Value
            _temProfissional = TemTurmas(EscolaDb.PROFISSIONAL)
            Return _temProfissional.Value
        End Function

        Private Shared Function TemTurmas(ligacao As String) As Boolean
            Using cn = EscolaDb.Abrir(ligacao)
                Return cn.ExecuteScalar(Of Boolean)("SELECT EXISTS (SELECT 1 FROM Turma)")
            End Using
        End Function

    End Class

End Namespace
