''' <summary>
''' One sub-measure with the student subjects it is ticked (or unticked) in.
''' </summary>
Public Class DL54_SubMedidasAlunoDisciplina

    Public Property Acomodacao As DL54_Medida
    Public Property AcomodacoesAlunosDisciplinas As List(Of DL54_Sub_MedidaAlunoDisciplina)

    Public Sub New(acomodacao As DL54_Medida, acomodacoesAlunosDisciplinas As List(Of DL54_Sub_MedidaAlunoDisciplina))
        Me.Acomodacao = acomodacao
        Me.AcomodacoesAlunosDisciplinas = acomodacoesAlunosDisciplinas
    End Sub

End Class
