''' <summary>
''' The teacher's justification and strategies for a student's subject.
''' </summary>
Public Class DL54_FundamentacaoAlunoDisciplina

    Public Property Id As Integer
    Public Property IdProfessor As Integer
    ''' <summary>
    ''' Ties both texts to a student's subject; the constructor stores it as given, without checking
    ''' for Nothing.
    ''' </summary>
    Public Property DadosAlunoDisciplina As DadosAlunoDisciplina
    Public Property Fundamentacao As String
    ''' <summary>
    ''' Strategies for the difficulties, kept apart from Fundamentacao, though the constructor sets
    ''' both together.
    ''' </summary>
    Public Property EstrategiasDificuldades As String

    Public Sub New(id As Integer, idProfessor As Integer, dadosAlunoDisciplina As DadosAlunoDisciplina, fundamentacao As String, estrategiasDificuldades As String)
        Me.Id = id
        Me.IdProfessor = idProfessor
        Me.DadosAlunoDisciplina = dadosAlunoDisciplina
        Me.Fundamentacao = fundamentacao
        Me.EstrategiasDificuldades = estrategiasDificuldades
    End Sub

End Class
