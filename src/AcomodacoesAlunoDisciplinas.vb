''' <summary>
''' Holds one measure together with the list of subjects it applies to.
''' </summary>
Public Class AcomodacoesAlunoDisciplinas

    Public Property Acomodacao As DL54_Medida
    Public Property DisciplinaAlunos As List(Of DL54_Disciplina)

End Class
