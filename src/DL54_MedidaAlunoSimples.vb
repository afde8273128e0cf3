''' <summary>
''' A measure of a student's process as read by DL54_Service.GetMedidasAlunos*: the process row's flags,
''' the measure's description, section and order, and the section names.
''' </summary>
Public Class DL54_MedidaAlunoSimples
    Public Property IdAluno As Integer
    Public Property IdProcesso As Integer
    Public Property IdMedida As Integer
    Public Property Descricao As String
    Public Property IdCategoria As Integer
    Public Property Ordem As Integer
    Public Property Decidida As Boolean
    Public Property Proposta As Boolean
    Public Property Categoria As String
    Public Property CategoriaPlural As String
    ''' <summary>
    ''' Names of the subjects where the student has sub-measures of this measure (identification of needs).
    ''' </summary>
    Public Property Disciplinas As New List(Of String)
End Class
