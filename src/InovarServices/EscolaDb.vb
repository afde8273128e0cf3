Namespace Global.InovarServices

    ''' <summary>
    ''' Opens the school databases by the caller's connection-string names: Ident, EnsinoBasico
    ''' (regular subsystem) and Profissional (vocational subsystem).
    ''' </summary>
    Friend Module EscolaDb
        Friend Const IDENT As String = "Ident"
        Friend Const REGULAR As String = "EnsinoBasico"
        Friend Const PROFISSIONAL As String = "Profissional"

        Friend Function Abrir(nome As String) As IDbConnection
            Return New InovarDal.IdentDbFactory(nome).OpenDbConnection()
        End Function

        ''' <summary>
        ''' The connection of a subsystem: the vocational one for Profissional, else the regular.
        ''' </summary>
        Friend Function AbrirPorApp(app As Integer) As IDbConnection
            Return Abrir(If(app = InovarMais.Core.Shared.AppItem.Profissional, PROFISSIONAL, REGULAR))
        End Function
    End Module

End Namespace
