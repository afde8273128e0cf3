Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A referral of a student in a school year (table dl54_sinalizacao).
    ''' </summary>
    Public Class DL54_Sinalizacao
        Public Property Id As Integer
        Public Property IdAluno As Integer
        Public Property AnoLetivo As Integer
        Public Property Data As Date
        ''' <summary>
        ''' Two separate Ids are kept: IdProfessor and IdUtilizador. Nothing here requires them to
        ''' refer to the same person.
        ''' </summary>
        Public Property IdProfessor As Integer
        Public Property IdUtilizador As Integer
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets the data columns only, and the audit columns stay Nothing. Data is a required Date,
        ''' so the caller must supply it; the parameterless constructor leaves it at Date.MinValue.
        ''' </summary>
        Public Sub New(id As Integer, idAluno As Integer, anoLetivo As Integer, data As Date, idProfessor As Integer, idUtilizador As Integer)
            Me.Id = id
            Me.IdAluno = idAluno
            Me.AnoLetivo = anoLetivo
            Me.Data = data
            Me.IdProfessor = idProfessor
            Me.IdUtilizador = idUtilizador
        End Sub
    End Class

End Namespace
