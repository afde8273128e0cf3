''' <summary>
''' One sub-measure of a student in one subject (a DL54_AcomodacaoAluno row), with the student and
''' subject keys. Deleted marks it to be removed on save.
''' </summary>
Public Class DL54_Sub_MedidaAlunoDisciplina

    Public Property Id As Integer
    Public Property IdAcomodacao As Integer
    Public Property IdProfessor As Integer
    Public Property Data As Date
    Public Property DadosAlunoDisciplina As DadosAlunoDisciplina
    Public Property Deleted As Boolean
    Public Property CreatedOn As Date?
    Public Property CreatedBy As String

    Public Sub New(id As Integer, idAcomodacao As Integer, idProfessor As Integer, data As Date, dadosAlunoDisciplina As DadosAlunoDisciplina, deleted As Boolean, createdOn As Date?, createdBy As String)
        Me.Id = id
        Me.IdAcomodacao = idAcomodacao
        Me.IdProfessor = idProfessor
        Me.Data = data
        Me.DadosAlunoDisciplina = dadosAlunoDisciplina
        Me.Deleted = deleted
        Me.CreatedOn = createdOn
        Me.CreatedBy = createdBy
    End Sub

End Class
