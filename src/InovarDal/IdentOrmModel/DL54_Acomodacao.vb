Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A sub-measure (table dl54_acomodacao): an item of a section (IdCategoria) of a measure (IdMedida).
    ''' </summary>
    Public Class DL54_Acomodacao
        ''' <summary>
        ''' Id is left at 0 by the parameterless constructor; the full constructor takes it as its
        ''' first argument.
        ''' </summary>
        Public Property Id As Integer
        Public Property IdCategoria As Integer
        Public Property Descricao As String
        Public Property Oficial As Boolean
        Public Property Ativa As Boolean
        Public Property Ordem As Integer
        Public Property AnoLetivo As Integer
        ''' <summary>
        ''' The section also has its own IdMedida (DL54_AcomodacaoCategoria.IdMedida), and nothing
        ''' in this class checks that the two agree.
        ''' </summary>
        Public Property IdMedida As Integer
        Public Property DisponivelDocentes As Boolean
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        ''' <summary>
        ''' Leaves every property at its default (0, False, Nothing), so the caller fills the
        ''' properties one by one.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets every data column but none of the four audit columns, which stay Nothing.
        ''' </summary>
        Public Sub New(id As Integer, idCategoria As Integer, descricao As String, oficial As Boolean, ativa As Boolean, ordem As Integer, anoLetivo As Integer, idMedida As Integer, disponivelDocentes As Boolean)
            Me.Id = id
            Me.IdCategoria = idCategoria
            Me.Descricao = descricao
            Me.Oficial = oficial
            Me.Ativa = ativa
            Me.Ordem = ordem
            Me.AnoLetivo = anoLetivo
            Me.IdMedida = idMedida
            Me.DisponivelDocentes = disponivelDocentes
        End Sub
    End Class

End Namespace
