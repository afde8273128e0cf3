Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A sub-measure marked for a student in a subject of an enrolment (table dl54_acomodacaoaluno).
    ''' </summary>
    Public Class DL54_AcomodacaoAluno
        Public Property Id As Integer
        Public Property IdAluno As Integer
        Public Property AnoLetivo As Integer
        Public Property IdTurma As Integer
        ''' <summary>
        ''' AplicacaoOrigem is stored as a plain Integer, and nothing in this class limits its
        ''' range.
        ''' </summary>
        Public Property AplicacaoOrigem As Integer
        Public Property IdMatricula As Integer
        Public Property IdDisciplina As Integer
        Public Property IdGrupo As Integer
        Public Property IdTipoDisciplina As Integer
        Public Property IdProfessor As Integer
        Public Property IdAcomodacao As Integer
        ''' <summary>
        ''' Data is a non-nullable Date, so a row made with the parameterless constructor holds
        ''' Date.MinValue until it is set.
        ''' </summary>
        Public Property Data As Date
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Unlike most DL54 constructors, this one takes the creation audit pair but not
        ''' ModifiedBy/ModifiedOn. Note that createdOn comes before createdBy here, the reverse of
        ''' the property order, so positional callers must keep that order.
        ''' </summary>
        Public Sub New(id As Integer, idAluno As Integer, anoLetivo As Integer, idTurma As Integer, aplicacaoOrigem As Integer, idMatricula As Integer,
                       idDisciplina As Integer, idGrupo As Integer, idTipoDisciplina As Integer, idProfessor As Integer, idAcomodacao As Integer,
                       data As Date, createdOn As Date?, createdBy As String)
            Me.Id = id
            Me.IdAluno = idAluno
            Me.AnoLetivo = anoLetivo
            Me.IdTurma = idTurma
            Me.AplicacaoOrigem = aplicacaoOrigem
            Me.IdMatricula = idMatricula
            Me.IdDisciplina = idDisciplina
            Me.IdGrupo = idGrupo
            Me.IdTipoDisciplina = idTipoDisciplina
            Me.IdProfessor = idProfessor
            ' IdAcomodacao points to the DL54_Acomodacao row that is marked. The other Id columns
            ' place it in a student, enrolment, class, subject and teacher.
            Me.IdAcomodacao = idAcomodacao
            Me.Data = data
            Me.CreatedOn = createdOn
            Me.CreatedBy = createdBy
        End Sub
    End Class

End Namespace
