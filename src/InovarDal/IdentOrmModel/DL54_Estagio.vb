Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' An internship of a process's individual transition plan (table dl54_estagio).
    ''' </summary>
    Public Class DL54_Estagio
        Public Property Id As Integer
        Public Property IdProcesso As Integer
        ''' <summary>
        ''' The five text fields below are the only ones IsEqualTo compares.
        ''' </summary>
        Public Property Local As String
        Public Property Atividades As String
        Public Property Competencias As String
        Public Property Calendarizacao As String
        Public Property Responsavel As String
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Leaves the audit columns at Nothing.
        ''' </summary>
        Public Sub New(id As Integer, idProcesso As Integer, local As String, atividades As String, competencias As String, calendarizacao As String, responsavel As String)
            Me.Id = id
            Me.IdProcesso = idProcesso
            Me.Local = local
            Me.Atividades = atividades
            Me.Competencias = competencias
            Me.Calendarizacao = calendarizacao
            Me.Responsavel = responsavel
        End Sub

        ''' <summary>Same internship data (ids and audit columns aside).</summary>
        Public Function IsEqualTo(other As DL54_Estagio) As Boolean
            ' A Nothing argument gives False instead of throwing.
            If other Is Nothing Then Return False
            ' In VB, the = operator on strings treats Nothing and "" as equal, so a field left
            ' Nothing matches one stored as empty. Two internships of different processes
            ' (different IdProcesso) with the same five texts also compare True.
            Return Local = other.Local AndAlso Atividades = other.Atividades AndAlso Competencias = other.Competencias AndAlso
                   Calendarizacao = other.Calendarizacao AndAlso Responsavel = other.Responsavel
        End Function
    End Class

End Namespace
