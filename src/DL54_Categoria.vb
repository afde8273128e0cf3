''' <summary>
''' A category: a section of sub-measures of a measure (IdMedidaParent), or, through
''' DL54_Medida_Categoria, one of the three categories of measures.
''' </summary>
Public Class DL54_Categoria
    Public Property Id As Integer
    Public Property Descricao As String
    Public Property Oficial As Boolean
    Public Property Ativa As Boolean
    Public Property Ordem As Integer
    Public Property AnoLetivo As Integer
    Public Property IdMedidaParent As Integer

    Public Sub New()
    End Sub

    Public Sub New(id As Integer, descricao As String, oficial As Boolean, ativa As Boolean, ordem As Integer, anoLetivo As Integer, idMedidaParent As Integer)
        Me.Id = id
        Me.Descricao = descricao
        Me.Oficial = oficial
        Me.Ativa = ativa
        Me.Ordem = ordem
        Me.AnoLetivo = anoLetivo
        Me.IdMedidaParent = idMedidaParent
    End Sub
End Class
