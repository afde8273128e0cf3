Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' A process of a referral (table dl54_processo): the initial one or a revision; only one is Ativo.
    ''' </summary>
    Public Class DL54_Processo
        Public Property Id As Integer
        Public Property IdSinalizacao As Integer
        Public Property IdAluno As Integer
        Public Property AnoLetivo As Integer
        ''' <summary>
        ''' Nothing in this class keeps the rule of a single active process. The rows that hold
        ''' Ativo must be kept consistent by whoever saves them.
        ''' </summary>
        Public Property Ativo As Boolean
        Public Property Fundamentacao As String
        Public Property EstrategiasDificuldades As String
        Public Property IneficienciaMedidas As String
        Public Property Homologacao As Date?
        ''' <summary>
        ''' This value has three states: Nothing means no answer is recorded, and True or False is
        ''' the answer. RTPAprovadoPorEEData is a separate nullable value, so the two can disagree.
        ''' </summary>
        Public Property RTPAprovadoPorEE As Boolean?
        Public Property RTPAprovadoPorEEData As Date?
        ''' <summary>
        ''' RTP, PEI, PIT, NSE and RTP_ReduzTurma are independent flags, so any combination of them
        ''' can be set at once.
        ''' </summary>
        Public Property RTP As Boolean
        Public Property PEI As Boolean
        Public Property PIT As Boolean
        Public Property NSE As Boolean
        Public Property RTP_ReduzTurma As Boolean
        Public Property CreatedBy As String
        Public Property CreatedOn As Date?
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets only the key columns and Ativo. Every text, date and flag column keeps its default
        ''' (Nothing or False).
        ''' </summary>
        Public Sub New(id As Integer, idSinalizacao As Integer, idAluno As Integer, anoLetivo As Integer, ativo As Boolean)
            Me.Id = id
            Me.IdSinalizacao = idSinalizacao
            Me.IdAluno = idAluno
            Me.AnoLetivo = anoLetivo
            Me.Ativo = ativo
        End Sub

        ''' <summary>A copy of the row (all its members are values or strings).</summary>
        Public Function DeepClone() As DL54_Processo
            ' MemberwiseClone makes a shallow copy. Because the strings are immutable and the rest
            ' are values, changing the copy's properties never touches the original. The copy
            ' keeps the same Id.
            Return DirectCast(MemberwiseClone(), DL54_Processo)
        End Function
    End Class

End Namespace
