Imports Dapper

Namespace Global.InovarServices.GLOBAL_.Mensagens

    ''' <summary>
    ''' Internal messages of the school's users (table mensagem of the Ident database).
    ''' </summary>
    Public Class MensagensService

        ''' <summary>
        ''' Sends the message from the application itself: one message per recipient.
        ''' </summary>
        Public Sub EnviaMensagemByInovar(idsUtilizadores As IEnumerable(Of Integer), titulo As String, texto As String)
            Dim data = Now
            Using cn = EscolaDb.Abrir(EscolaDb.IDENT)
                For Each idUtilizador In idsUtilizadores.Distinct
                    cn.Execute("INSERT INTO mensagem (idutilizador, titulo, texto, data) VALUES (@idUtilizador, @titulo, @texto, @data)",
                               New With {idUtilizador, titulo, texto, data})
                Next
            End Using
        End Sub

    End Class

End Namespace
