''' <summary>
''' A referral (sinalização) of a student, with the student's name, class and enrolment when built for a list.
''' </summary>
Public Class DL54_Sinalizacao
    Public Property Id As Integer
    Public Property AnoLetivo As Integer
    Public Property IdAluno As Integer
    Public Property Data As Date
    Public Property IdProfessor As Integer
    Public Property IdUtilizadorProposta As Integer
    Public Property AlunoNome As String
    Public Property DadosTurma As DL54_Turma
    Public Property IdMatricula As Integer
    Public Property NumeroProcesso As Integer

    ''' <summary>
    ''' Sets only the six stored referral fields, so AlunoNome and DadosTurma stay Nothing and
    ''' IdMatricula and NumeroProcesso stay 0.
    ''' </summary>
    Public Sub New(id As Integer, anoLetivo As Integer, idAluno As Integer, data As Date, idProfessor As Integer, idUtilizadorProposta As Integer)
        Me.Id = id
        Me.AnoLetivo = anoLetivo
        Me.IdAluno = idAluno
        Me.Data = data
        Me.IdProfessor = idProfessor
        Me.IdUtilizadorProposta = idUtilizadorProposta
    End Sub

    ''' <summary>
    ''' The list constructor calls the six-field constructor first, so both constructors set the
    ''' shared fields in one place, and then it adds the student's name, class, enrolment and
    ''' process number.
    ''' </summary>
    Public Sub New(id As Integer, anoLetivo As Integer, idAluno As Integer, data As Date, idProfessor As Integer, idUtilizadorProposta As Integer,
                   alunoNome As String, dadosTurma As DL54_Turma, idMatricula As Integer, numeroProcesso As Integer)
        Me.New(id, anoLetivo, idAluno, data, idProfessor, idUtilizadorProposta)
        Me.AlunoNome = alunoNome
        Me.DadosTurma = dadosTurma
        Me.IdMatricula = idMatricula
        Me.NumeroProcesso = numeroProcesso
    End Sub
End Class
