Imports InovarMais.Core.Shared

''' <summary>
''' A student's class in a school year, with the enrolment and the student's own year and level.
''' A student with no class holds only the student id and an empty DL54_Turma.
''' </summary>
Public Class DL54_TurmaAluno

    Public Property IdAluno As Integer
    Public Property DadosTurma As DL54_Turma
    Public Property IdAnoAluno As Integer
    Public Property AnoAluno As String = ""
    Public Property NivelEnsino As String = ""
    Public Property IdEscola As Integer
    Public Property IdMatricula As Integer

    Public Sub New(idAluno As Integer)
        Me.IdAluno = idAluno
        Me.DadosTurma = New DL54_Turma()
    End Sub

    Public Sub New(idAluno As Integer, idAno As Integer, ano As String, idTurma As Integer, turma As String, idAnoAluno As Integer, anoAluno As String, nivelEnsino As String, idEscola As Integer, aplicacao As AppItem, idMatricula As Integer)
        Me.IdAluno = idAluno
        Me.DadosTurma = New DL54_Turma(aplicacao, idAno, ano, idTurma, turma)
        Me.IdAnoAluno = idAnoAluno
        Me.AnoAluno = anoAluno
        Me.NivelEnsino = nivelEnsino
        Me.IdEscola = idEscola
        Me.IdMatricula = idMatricula
    End Sub

End Class
