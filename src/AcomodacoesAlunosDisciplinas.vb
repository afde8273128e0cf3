''' <summary>
''' Pairs a measure, its name and sort position with the subjects and the student ids in each, plus
''' a shared default sort.
''' </summary>
Public Class AcomodacoesAlunosDisciplinas

    Public Property Acomodacao As DL54_Medida
    Public Property NomeMedida As String
    Public Property OrdemMedida As Integer
    Public Property DisciplinaAlunos As List(Of DL54_DisciplinaIdsAlunos)

    ''' <summary>
    ''' Sorts by OrdemMedida first, then the category's Ordem, then the measure's own Ordem.
    ''' Acomodacao and its Categoria must not be Nothing.
    ''' </summary>
    Public Shared Function DefaultOrder(source As IEnumerable(Of AcomodacoesAlunosDisciplinas)) As IEnumerable(Of AcomodacoesAlunosDisciplinas)
        Return source.OrderBy(Function(x) x.OrdemMedida).ThenBy(Function(x) x.Acomodacao.Categoria.Ordem).ThenBy(Function(x) x.Acomodacao.Ordem)
    End Function

End Class
