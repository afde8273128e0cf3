''' <summary>
''' Class-wide totals for one measure: student ids, subjects, and the student ids under each
''' subject.
''' </summary>
Public Class AcomodacoesTotaisTurma

    Public Property Acomodacao As DL54_Medida
    Public Property IdsAlunos As List(Of Integer)
    Public Property Disciplinas As List(Of DL54_Disciplina)
    Public Property DisciplinaAlunos As Dictionary(Of DL54_Disciplina, List(Of Integer))

End Class
