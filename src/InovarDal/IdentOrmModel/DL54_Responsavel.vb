Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A person responsible for a process's measures (IdTipo 1) or for its PIT (IdTipo 2) (table dl54_responsavel).
    ''' </summary>
    Public Class DL54_Responsavel
        Public Property Id As Integer
        Public Property IdTipo As Integer
        Public Property IdProcesso As Integer
        Public Property Nome As String
        Public Property Funcao As String
        Public Property IdUtilizador As Integer
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, idTipo As Integer, idProcesso As Integer, nome As String, funcao As String, idUtilizador As Integer)
            Me.Id = id
            Me.IdTipo = idTipo
            Me.IdProcesso = idProcesso
            Me.Nome = nome
            Me.Funcao = funcao
            Me.IdUtilizador = idUtilizador
        End Sub

        ''' <summary>Same person in the same role (ids and audit columns aside).</summary>
        Public Function IsEqualTo(other As DL54_Responsavel) As Boolean
            If other Is Nothing Then Return False
            Return IdTipo = other.IdTipo AndAlso Nome = other.Nome AndAlso Funcao = other.Funcao AndAlso IdUtilizador = other.IdUtilizador
        End Function
    End Class

End Namespace
