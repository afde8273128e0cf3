Imports System.Web.Security
Imports Dapper

Namespace Global.InovarServices

    ''' <summary>
    ''' The school's users (table utilizador of the Ident database) as membership users: the user id is
    ''' the ProviderUserKey.
    ''' </summary>
    Public Class InovarMembership

        ''' <summary>
        ''' Provider name given to every MembershipUser that GetAllUsers builds, so each user
        ''' reports this provider as its source.
        ''' </summary>
        Public Const ProviderName As String = "InovarMembership"

        ''' <summary>
        ''' Dapper fills these properties from the id, username and email columns by matching column
        ''' names to property names.
        ''' </summary>
        Friend Class Utilizador
            Public Property Id As Integer
            Public Property Username As String
            Public Property Email As String
        End Class

        ''' <summary>
        ''' Rows come in username order, and each becomes a MembershipUser whose ProviderUserKey is
        ''' the user id. It is approved and not locked out, has no password question or comment, and
        ''' has Date.MinValue for all five dates.
        ''' </summary>
        Public Shared Function GetAllUsers() As MembershipUserCollection
            Dim output As New MembershipUserCollection()
            Using cn = EscolaDb.Abrir(EscolaDb.IDENT)
                For Each u In cn.Query(Of Utilizador)("SELECT id, username, email FROM utilizador ORDER BY username")
                    output.Add(New MembershipUser(ProviderName, u.Username, u.Id, u.Email, Nothing, Nothing, True, False,
                                                  Date.MinValue, Date.MinValue, Date.MinValue, Date.MinValue, Date.MinValue))
                Next
            End Using
            Return output
        End Function

    End Class

End Namespace
