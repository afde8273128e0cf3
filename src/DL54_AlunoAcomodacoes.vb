''' <summary>
''' One sub-measure as shown for a student's subject: the sub-measure and, when the student has it,
''' the stored row's data. Deleted marks a sub-measure to be unticked on save.
''' </summary>
Public Class DL54_AlunoAcomodacoes

    Public Property Id As Integer
    Public Property Acomodacao As DL54_Medida
    Public Property IdProfessor As Integer
    Public Property Data As Date
    Public Property Deleted As Boolean
    Public Property CreatedOn As Date?
    Public Property CreatedBy As String

    Public Sub New(acomodacao As DL54_Medida)
        Me.Acomodacao = acomodacao
    End Sub

End Class
