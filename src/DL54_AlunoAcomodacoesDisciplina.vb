''' <summary>
''' A student's subject that has sub-measures: teachers, first and last marking, number of
''' sub-measures and the ids of the measures they belong to.
''' </summary>
Public Class DL54_AlunoAcomodacoesDisciplina
    Inherits DL54_AlunoMedidaDisciplina

    Public Property IdsMedidas As List(Of Integer)

    Public Sub New(dadosAlunoEDisciplina As DadosAlunoDisciplina, professores As String, primeiraData As DateTime, ultimaData As DateTime, total As Integer, idsMedidas As List(Of Integer))
        MyBase.New(dadosAlunoEDisciplina, professores, primeiraData, ultimaData, total)
        Me.IdsMedidas = idsMedidas
    End Sub

End Class
