' Data for flagging a student's needs in a school year: who flagged it and when, the
' justification, the class and the proposed measures.
Imports InovarMais.Core

Public Class DL54_IdentificacaoNecessidades

    Public Property AnoLetivo As Integer

    Public Property IdProfessor As Integer

    Public Property IdUtilizador As Integer

    Public Property DataSinalizacao As Date

    Public Property IdProcesso As Integer

    Public Property IdAluno As Integer

    Public Property Fundamentacao As String

    Public Property EstrategiasDificuldades As String

    Public Property NomeSinalizador As String

    Public Property Turma As DL54_TurmaAluno
    ''' <summary>
    ''' Starts as an empty list, so callers can add measures without a null check.
    ''' </summary>
    Public Property Medidas As New List(Of DL54_MedidaAlunoSimples)

End Class
