Imports InovarMais.Core.Shared

''' <summary>
''' A student's enrolment in one subject of a school year: the keys that a sub-measure or a
''' justification of that subject is stored under.
''' </summary>
Public Class DadosAlunoDisciplina

    Public Property IdAluno As Integer
    Public Property AnoLetivo As Integer
    Public Property IdTurma As Integer
    Public Property AplicacaoOrigem As AppItem
    Public Property IdMatricula As Integer
    Public Property Disciplina As DL54_Disciplina
    Public Property NomeDisciplina As String = ""

    Public Sub New(idAluno As Integer, anoLetivo As Integer, idTurma As Integer, aplicacaoOrigem As AppItem, idMatricula As Integer, disciplina As DL54_Disciplina, nomeDisciplina As String)
        Me.IdAluno = idAluno
        Me.AnoLetivo = anoLetivo
        Me.IdTurma = idTurma
        Me.AplicacaoOrigem = aplicacaoOrigem
        Me.IdMatricula = idMatricula
        Me.Disciplina = disciplina
        Me.NomeDisciplina = nomeDisciplina
    End Sub

    Public Sub New(idAluno As Integer, anoLetivo As Integer, idTurma As Integer, aplicacaoOrigem As Integer, idMatricula As Integer, idDisciplina As Integer, idGrupo As Integer, idTipoDisciplina As Integer, nomeDisciplina As String)
        Me.New(idAluno, anoLetivo, idTurma, CType(aplicacaoOrigem, AppItem), idMatricula, New DL54_Disciplina(idDisciplina, idGrupo, idTipoDisciplina), nomeDisciplina)
    End Sub

End Class
