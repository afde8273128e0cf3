' Holds a student's id, name and process number, plus optional class data, and builds display text
' from them. Descricao adds the class name with year in parentheses only when class data exists
' and that name is not blank. Otherwise it falls back to ProcessoMaisNome.
Imports InovarDal.AlunoDAL
Public Class DL54_Aluno
    Public Property Id As Integer
    Public Property Nome As String
    Public Property Processo As Integer
    Public Property DadosTurma As DL54_Turma

    Public ReadOnly Property ProcessoMaisNome As String
        Get
            Return Processo & " - " & Nome
        End Get
    End Property
    Public ReadOnly Property Descricao As String
        Get
            ' Example: Processo 123, Nome "Ana" and NomeTurmaComAno "7B" give "123 - Ana (7B)".
            ' With no class data, or a blank class name, the result is "123 - Ana".
            If DadosTurma IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(DadosTurma.NomeTurmaComAno) Then
                Return ProcessoMaisNome & " (" & DadosTurma.NomeTurmaComAno & ")"
            End If
            Return ProcessoMaisNome
        End Get
    End Property
    Public Sub New(idAluno As Integer, nome As String, numProcesso As Integer)
        ' Chains to the four-argument constructor with no class data, so Descricao shows only the
        ' process and name.
        Me.New(idAluno, nome, numProcesso, Nothing)
    End Sub
    Public Sub New(idAluno As Integer, nome As String, numProcesso As Integer, dadosTurma As DL54_Turma)
        Me.Id = idAluno
        Me.Nome = nome
        Me.Processo = numProcesso
        Me.DadosTurma = dadosTurma
    End Sub

End Class
