''' <summary>
''' One row of the monitoring list: a process, its student and class, the categories of its
''' decided measures, its plans and its state.
''' </summary>
Public Class DL54_DTOMonitorizacao

    Public Property IdProcesso As Integer
    Public Property IdAluno As Integer
    Public Property NumeroProcesso As Integer
    Public Property NomeAluno As String
    Public Property DadosTurma As DL54_Turma
    Public Property Categorias As HashSet(Of Integer)
    Public Property NSE As Boolean
    Public Property PIT As Boolean
    Public Property PEI As Boolean
    Public Property Estado As String
    Public Property RedutorTurma As Boolean

    Public Sub New(idProcesso As Integer, idAluno As Integer, numeroProcesso As Integer, nomeAluno As String, dadosTurma As DL54_Turma, categorias As HashSet(Of Integer), nse As Boolean, pit As Boolean, pei As Boolean, estado As String)
        Me.IdProcesso = idProcesso
        Me.IdAluno = idAluno
        Me.NumeroProcesso = numeroProcesso
        Me.NomeAluno = nomeAluno
        Me.DadosTurma = dadosTurma
        Me.Categorias = categorias
        Me.NSE = nse
        Me.PIT = pit
        Me.PEI = pei
        Me.Estado = estado
    End Sub

End Class
