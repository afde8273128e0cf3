Namespace Global.InovarServices.DALDTOs

    ''' <summary>
    ''' A member of a team: name, the subject or role he answers for, and his user.
    ''' </summary>
    Public Class DTOElemento
        Public Property Id As Integer
        Public Property NomeElemento As String
        Public Property NomeDisciplina As String
        Public Property FK_Utilizador As Integer
        Public Property Cargo As String

        Public Sub New(id As Integer, nomeElemento As String, nomeDisciplina As String, fkUtilizador As Integer, cargo As String)
            Me.Id = id
            Me.NomeElemento = nomeElemento
            Me.NomeDisciplina = nomeDisciplina
            Me.FK_Utilizador = fkUtilizador
            Me.Cargo = cargo
        End Sub
    End Class

End Namespace
