''' <summary>
''' A plain settable record of a process revision; the constructor sets nothing.
''' </summary>
Public Class DL54_RevisaoProcesso

    Public Sub New()

    End Sub
    Public Property Id As Integer
    Public Property CreatedOn As DateTime
    Public Property Ativo As Boolean
    Public Property Descricao As String
End Class
