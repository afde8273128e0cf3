Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A section of sub-measures of a measure (table dl54_acomodacaocategoria).
    ''' </summary>
    Public Class DL54_AcomodacaoCategoria
        Public Property Id As Integer
        Public Property Descricao As String
        Public Property Oficial As Boolean
        Public Property Ativa As Boolean
        ''' <summary>
        ''' Ordem is an Integer taken as given; nothing here stops two sections from sharing the
        ''' same value.
        ''' </summary>
        Public Property Ordem As Integer
        Public Property AnoLetivo As Integer
        Public Property IdMedida As Integer
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Fills the section's data columns only. CreatedBy/CreatedOn/ModifiedBy/ModifiedOn stay
        ''' Nothing and the caller must set them.
        ''' </summary>
        Public Sub New(id As Integer, descricao As String, oficial As Boolean, ativa As Boolean, ordem As Integer, anoLetivo As Integer, idMedida As Integer)
            Me.Id = id
            Me.Descricao = descricao
            Me.Oficial = oficial
            Me.Ativa = ativa
            Me.Ordem = ordem
            Me.AnoLetivo = anoLetivo
            Me.IdMedida = idMedida
        End Sub
    End Class

End Namespace
