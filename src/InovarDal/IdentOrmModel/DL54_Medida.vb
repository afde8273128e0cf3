Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A measure of a school year (table dl54_medida). Audit columns, as on every DL54 row that is
    ''' saved with a user: CreatedBy/CreatedOn (set on insert), ModifiedBy/ModifiedOn (set on update).
    ''' </summary>
    Public Class DL54_Medida
        Public Property Id As Integer
        Public Property IdCategoria As Integer
        Public Property Descricao As String
        Public Property Oficial As Boolean
        Public Property Ativa As Boolean
        Public Property Ordem As Integer
        Public Property CodigoInterno As Integer
        Public Property AnoLetivo As Integer
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, idCategoria As Integer, descricao As String, oficial As Boolean, ativa As Boolean, ordem As Integer, codigoInterno As Integer, anoLetivo As Integer)
            Me.Id = id
            Me.IdCategoria = idCategoria
            Me.Descricao = descricao
            Me.Oficial = oficial
            Me.Ativa = ativa
            Me.Ordem = ordem
            Me.CodigoInterno = codigoInterno
            Me.AnoLetivo = anoLetivo
        End Sub
    End Class

End Namespace
