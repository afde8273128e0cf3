Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A measure of a process (table dl54_processomedidas), proposed and/or decided. IdCategoria, Ordem
    ''' and Descricao have no column: they come from the measure (DL54_Service.BuildMedidasProcesso).
    ''' </summary>
    Public Class DL54_ProcessoMedidas
        Public Property Id As Integer
        Public Property IdProcesso As Integer
        Public Property IdMedida As Integer
        Public Property Proposta As Boolean
        Public Property Decidida As Boolean
        ''' <summary>
        ''' Fundamentacao holds a single text for the measure, kept apart from the process's own
        ''' Fundamentacao.
        ''' </summary>
        Public Property Fundamentacao As String
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        ''' <summary>
        ''' These three values are copied from the measure when the object is built. Editing them
        ''' here does not change the measure.
        ''' </summary>
        Public Property IdCategoria As Integer
        Public Property Ordem As Integer
        Public Property Descricao As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Watch the argument order: proposta and decidida come before idMedida, and fundamentacao
        ''' sits between idCategoria and ordem. This order differs from the property order, so
        ''' positional callers must follow it. Audit columns are not set.
        ''' </summary>
        Public Sub New(id As Integer, idProcesso As Integer, proposta As Boolean, decidida As Boolean, idMedida As Integer, idCategoria As Integer,
                       fundamentacao As String, ordem As Integer, descricao As String)
            Me.Id = id
            Me.IdProcesso = idProcesso
            Me.Proposta = proposta
            Me.Decidida = decidida
            Me.IdMedida = idMedida
            Me.IdCategoria = idCategoria
            Me.Fundamentacao = fundamentacao
            Me.Ordem = ordem
            Me.Descricao = descricao
        End Sub
    End Class

End Namespace
