' Groups a simple process, its class data, the student's name and the process number into one
' object, all set together by the single constructor.
Imports DL54.DL54_SqlGenerator

Public Class DL54_ProcessoAlunoTurma

    Public Property Processo As DL54_ProcessoSimples
    Public Property DadosTurma As DL54_Turma
    Public Property NomeAluno As String
    Public Property NumeroProcesso As Integer

    Public Sub New(processo As DL54_ProcessoSimples, dadosTurma As DL54_Turma, nomeAluno As String, numProcesso As Integer)
        Me.Processo = processo
        Me.DadosTurma = dadosTurma
        Me.NomeAluno = nomeAluno
        Me.NumeroProcesso = numProcesso
    End Sub

End Class
