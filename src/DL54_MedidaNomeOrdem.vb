''' <summary>
''' Name, order and category of a measure.
''' </summary>
Public Class DL54_MedidaNomeOrdem
    Public Property Id As Integer
    Public Property Descricao As String
    Public Property Ordem As Integer
    Public Property IdCategoria As Integer
End Class
