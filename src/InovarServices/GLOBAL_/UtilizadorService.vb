Imports Dapper

Namespace Global.InovarServices.GLOBAL_

    ''' <summary>
    ''' Names of the school's users (table utilizador of the Ident database).
    ''' </summary>
    Public Class UtilizadorService

        ''' <summary>
        ''' User id -> real name, for the given ids that exist.
        ''' </summary>
        Public Shared Function HashNomesUtilizadores(idsUtilizadores As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
            Dim output As New Dictionary(Of Integer, String)
            Using cn = EscolaDb.Abrir(EscolaDb.IDENT)
                For Each u In cn.Query(Of EnsinoBasico.UtilService.NomeSigla)("SELECT id, nome FROM utilizador WHERE id = ANY(@ids)", New With {.ids = idsUtilizadores.Distinct.ToArray})
                    output(u.Id) = If(u.Nome, "")
                Next
            End Using
            Return output
        End Function

        ''' <summary>
        ''' The user's real name; empty for an unknown id.
        ''' </summary>
        Public Function GetRealUserName(idUtilizador As Integer) As String
            Dim hash = HashNomesUtilizadores({idUtilizador})
            Return If(hash.ContainsKey(idUtilizador), hash(idUtilizador), String.Empty)
        End Function

    End Class

End Namespace
