Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A member of the EMAEI team (table dl54_equipaemaei): a user, the period of the membership and
    ''' whether the member is the coordinator.
    ''' </summary>
    Public Class DL54_EquipaEMAEI
        Public Property Id As Integer
        Public Property IDUtilizador As Integer
        Public Property Inicio As Date
        Public Property Termo As Date
        Public Property IsCoordenador As Boolean
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, idUtilizador As Integer, inicio As Date, termo As Date, isCoordenador As Boolean)
            Me.Id = id
            Me.IDUtilizador = idUtilizador
            Me.Inicio = inicio
            Me.Termo = termo
            Me.IsCoordenador = isCoordenador
        End Sub
    End Class

End Namespace
