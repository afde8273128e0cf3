Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A marking or unmarking (Deleted) of a student's sub-measure in a subject (table dl54_acomodacaoalunolog).
    ''' </summary>
    Public Class DL54_AcomodacaoAlunoLog
        Public Property Id As Integer
        Public Property AnoLetivo As Integer
        Public Property AplicacaoOrigem As Integer
        Public Property IdTurma As Integer
        Public Property IdAluno As Integer
        Public Property IdMatricula As Integer
        Public Property IdDisciplina As Integer
        Public Property IdGrupo As Integer
        Public Property IdTipoDisciplina As Integer
        ''' <summary>
        ''' There is no IdAcomodacao column, so an entry names the sub-measure only through this
        ''' text. A later rename of the sub-measure does not change past entries.
        ''' </summary>
        Public Property Descricao As String
        Public Property Deleted As Boolean
        Public Property Data As Date
        ''' <summary>
        ''' User is a plain string taken from the constructor, unlike the CreatedBy/ModifiedBy pair
        ''' on the data rows.
        ''' </summary>
        Public Property User As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Id is left at 0. Note that the argument order (anoLetivo, aplicacaoOrigem, idTurma,
        ''' idAluno…) differs from DL54_AcomodacaoAluno's constructor, so positional calls cannot be
        ''' copied between them.
        ''' </summary>
        Public Sub New(anoLetivo As Integer, aplicacaoOrigem As Integer, idTurma As Integer, idAluno As Integer, idMatricula As Integer,
                       idDisciplina As Integer, idGrupo As Integer, idTipoDisciplina As Integer, descricao As String, deleted As Boolean, user As String)
            Me.AnoLetivo = anoLetivo
            Me.AplicacaoOrigem = aplicacaoOrigem
            Me.IdTurma = idTurma
            Me.IdAluno = idAluno
            Me.IdMatricula = idMatricula
            Me.IdDisciplina = idDisciplina
            Me.IdGrupo = idGrupo
            Me.IdTipoDisciplina = idTipoDisciplina
            Me.Descricao = descricao
            Me.Deleted = deleted
            ' The entry is stamped with the local clock at the moment the object is built, not
            ' when it is saved.
            Me.Data = Now
            Me.User = user
        End Sub
    End Class

End Namespace
