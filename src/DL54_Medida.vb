''' <summary>
''' A measure (Categoria is its DL54_Medida_Categoria) or a sub-measure (Categoria is its section,
''' IdMedidaParent its measure). The properties that name columns of dl54_medida let it be saved as such.
''' </summary>
Public Class DL54_Medida
    Public Property Id As Integer
    Public Property Descricao As String
    Public Property Categoria As DL54_Categoria
    Public Property Oficial As Boolean
    Public Property Ativa As Boolean
    Public Property Ordem As Integer
    Public Property CodigoInterno As Integer
    Public Property AnoLetivo As Integer
    Public Property IdMedidaParent As Integer
    Public Property DisponivelDocentes As Boolean

    ''' <summary>The id of Categoria (0 without one).</summary>
    Public ReadOnly Property IdCategoria As Integer
        Get
            Return If(Categoria Is Nothing, 0, Categoria.Id)
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>Whether teachers can mark the sub-measure.</summary>
    Public Function GetTextoDisponivelDocentes() As String
        Return If(DisponivelDocentes, "Disponível para os docentes", "Não disponível para os docentes")
    End Function

    ''' <summary>The change of availability to teachers, as an action.</summary>
    Public Function GetTextoDisponivelDocentesAcao() As String
        Return If(DisponivelDocentes, "Disponibilizada aos docentes", "Retirada aos docentes")
    End Function

    Public Sub New(id As Integer, descricao As String, categoria As DL54_Categoria, oficial As Boolean, ativa As Boolean, ordem As Integer, codigoInterno As Integer, anoLetivo As Integer)
        Me.Id = id
        Me.Descricao = descricao
        Me.Categoria = categoria
        Me.Oficial = oficial
        Me.Ativa = ativa
        Me.Ordem = ordem
        Me.CodigoInterno = codigoInterno
        Me.AnoLetivo = anoLetivo
    End Sub

    Public Sub New(id As Integer, descricao As String, categoria As DL54_Categoria, oficial As Boolean, ativa As Boolean, ordem As Integer, codigoInterno As Integer, anoLetivo As Integer, idMedidaParent As Integer, disponivelDocentes As Boolean)
        Me.New(id, descricao, categoria, oficial, ativa, ordem, codigoInterno, anoLetivo)
        Me.IdMedidaParent = idMedidaParent
        Me.DisponivelDocentes = disponivelDocentes
    End Sub
End Class
